' Runs a full-screen 640x480 DirectDraw and DirectSound puzzle on an 8x8 board of colored balls. A
' click rotates the 2x2 block under the cursor, runs of three equal balls are removed, the balls
' above fall, new ones drop in from a per-column reserve, and repeated removals form a chain.
' Form1_Load sets up DirectX and enters LoopBlt, which draws one frame per pass through blt,
' chosen by playfg and, on the board, by ClickMouse and delfg. Board moves cycle kaiten_blt,
' Check, Small_blt, ochi_blt, Check, sharing Count, haiti, d_haiti, els, BallMove and FollMove.
' Timers drain the time bar, and results go to hiscore.txt.
Imports System.Text

Public Class Form1

    ''' <summary>
    ''' timeBeginPeriod(1) in Form1_Load and timeEndPeriod(1) on the exit paths bracket a 1 ms
    ''' system timer resolution, which FPSWait needs for its 16 ms frame budget measured with
    ''' timeGetTime and Sleep.
    ''' </summary>
    Public Declare Function timeGetTime Lib "winmm.dll" Alias "timeGetTime" () As Integer
    Public Declare Function timeEndPeriod Lib "winmm.dll" Alias "timeEndPeriod" (ByVal uPeriod As Integer) As Integer
    Public Declare Function timeBeginPeriod Lib "winmm.dll" Alias "timeBeginPeriod" (ByVal uPeriod As Integer) As Integer
    Public Declare Sub Sleep Lib "kernel32" Alias "Sleep" (ByVal dwMilliseconds As Integer)

    ''' <summary>
    ''' On Windows 9x, setting SPI_SCREENSAVERRUNNING to True makes the system treat the program as
    ''' a running screen saver, which keeps the system task-switch key combinations from leaving the
    ''' full-screen game; EndProgram sets it back to False.
    ''' </summary>
    <System.Runtime.InteropServices.DllImport("user32", EntryPoint:="SystemParametersInfo")> _
    Private Shared Function SystemParametersInfo(ByVal uAction As Integer, ByVal uParam As Boolean, <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.LPStr)> ByVal lpvParam As String, ByVal fuWinIni As Integer) As Integer
    End Function
    Private Const SPI_SCREENSAVERRUNNING = 97
    ''' <summary>
    ''' Registers a system-wide hotkey for this window, so the key arrives as WM_HOTKEY in WndProc
    ''' instead of doing its normal action; it is used for Alt+Tab with id &amp;H37D on NT-family
    ''' systems, and EndProgram unregisters it.
    ''' </summary>
    <System.Runtime.InteropServices.DllImport("user32", EntryPoint:="RegisterHotKey")> _
    Private Shared Function RegisterHotKey(ByVal hWnd As IntPtr, ByVal id As Integer, ByVal fsModifier As Integer, ByVal vk As Integer) As Integer
    End Function
    Public Declare Function UnregisterHotKey Lib "user32" (ByVal hwnd As IntPtr, ByVal id As Integer) As Integer
    Public Declare Function GetKeyState Lib "user32" (ByVal nVirtKey As Long) As Integer
    Public Declare Sub keybd_event Lib "user32" (ByVal bVk As Byte, ByVal bScan As Byte, ByVal dwFlags As Integer, ByVal dwExtraInfo As IntPtr)
    ''' <summary>
    ''' Returns a value whose high bit is set while the key is down; keys_KeyDown ANDs two results
    ''' bitwise, so its test is true when the results share a set bit, as when both keys are held.
    ''' </summary>
    Declare Function GetAsyncKeyState Lib "user32" (ByVal vKey As Integer) As Integer

    Private Const MOD_ALT As Integer = &H1
    Private Const MOD_CONTROL As Integer = &H2
    Private Const VK_DELETE As Integer = &H2E
    Private Const VK_TAB As Integer = &H9
    Private Const VK_CONTROL As Integer = 17
    Public Const VK_PROCESSKEY As Integer = &HE5    'IMEのキーコード
    Public Const KEYEVENTF_KEYUP As Integer = &H2    'キー解放のコード
    Private Const VK_SEPARATOR As Integer = &H6C    'テンキーの「,.」のキーコード
    ''' <summary>
    ''' Values combined by the five-argument RegisterHotKey overload; Alt and Tab equal the Windows
    ''' modifier and virtual-key codes that the Alt+Tab hotkey uses.
    ''' </summary>
    <Flags()> _
    Private Enum KeyModifiers
        None = 0
        Alt = &H1
        Control = &H11
        Delete = &H2E
        Tab = &H9
    End Enum

    ''' <summary>
    ''' haiti is the board, indexed (column, row), each value a ball color whose tile starts at x =
    ''' value * 48 in ChipDD; d_haiti is the board as it will be when the current rotation or fall
    ''' ends; BallMove holds how many rows each board ball still has to fall; Keika counts elapsed
    ''' play seconds; ClickMouse is 0 while the board accepts input and 1 or 2 (left or right
    ''' button; the bomb uses 1) while a move is animating.
    ''' </summary>
    Private haiti(7, 7), d_haiti(7, 7), BallMove(7, 7), Keika, ClickMouse As Integer     '配置
    ''' <summary>
    ''' FollBall is the set of balls waiting above each column, reserve row 7 being the one just
    ''' above board row 0; FollMove is how many rows each reserve ball still drops; els marks with 1
    ''' the board cells being removed.
    ''' </summary>
    Private FollBall(7, 7), FollMove(7, 7), els(7, 7) As Integer              '消去関連
    ''' <summary>
    ''' rensa counts removal passes in the current chain and d_rensa is the value shown; els_Count
    ''' is the number of cells in the last removal; T_up_Count is pending time-bar growth in pixels;
    ''' Count is the frame counter shared by the title, ready and board animations, so only one of
    ''' them can run at a time.
    ''' </summary>
    Private T_up_Count, rensa, d_rensa, Max_rensa, els_Count, score, Bomb, Count, Pos_X, Pos_Y As Integer  '数値系
    ''' <summary>
    ''' kaiten holds the column and row of the top-left cell of the 2x2 block being rotated, at most
    ''' 6 each so the block fits; b_up(1) is the next bomb threshold in units of 10000 points and
    ''' b_up(0) the step added to it after each award.
    ''' </summary>
    Private kaiten(1), b_up(1) As Integer           '回らせる為に使用
    ''' <summary>
    ''' playfg is the screen: 0 playing, 1 ready animation, 2 paused, 3 game over, 4 title, 5
    ''' ranking. delfg is the board phase: 0 idle, 1 shrinking removed balls, 2 falling, 3 bomb
    ''' requested. idofg is the ready-animation phase, break picks one of two pause screens,
    ''' HS_check is the ranking row won (10 for none), and count2 drives the game-over animation.
    ''' </summary>
    Private playfg, delfg, idofg, break, HS_check, count2 As Integer
    ''' <summary>
    ''' dxfg becomes 1 when the display is released, on suspend or quit, which makes LoopBlt leave
    ''' its loop; Form1_Activated sets it back to 0 after rebuilding DirectX.
    ''' </summary>
    Private dxfg, dxfg2 As Integer
    ''' <summary>
    ''' Ten ranking rows of score, name, level and best chain, kept as strings in the order they are
    ''' written to hiscore.txt; an empty score marks an unused row.
    ''' </summary>
    Private hiscore(9, 3) As String
    ''' <summary>
    ''' Name being typed on the game-over screen, ending in "_" while the blinking cursor is shown.
    ''' </summary>
    Private KeyBuf As String
    Private KeyLock As New Object
    Private HS_fn As String = "hiscore.txt"

    ''' <summary>
    ''' Time-bar width in pixels at the start of a game and after each level-up refill; the bar
    ''' image is 400 pixels wide, and a full bar of 400 raises Level.
    ''' </summary>
    Private Def_Count As Integer = 150
    Private T_Count As Integer = Def_Count        '時間計測
    ''' <summary>
    ''' Level and b_count set the number of colors: Ball_Set draws from 1 to Level + b_count, so 6
    ''' colors at level 1.
    ''' </summary>
    Private Level As Integer = 1
    Private b_count As Integer = 5
    ''' <summary>
    ''' Elapsed handlers run on thread-pool threads, alongside LoopBlt on the UI thread. ProTimer
    ''' drains the bar, ProTimer2 counts seconds, and ProTimer3 blinks the name cursor. T_Count
    ''' changes through Interlocked, and KeyBuf and mozi_i under KeyLock.
    ''' </summary>
    Private ProTimer As New System.Timers.Timer(500)
    Private ProTimer2 As New System.Timers.Timer(1000)
    Private ProTimer3 As New System.Timers.Timer(500)
    ''' <summary>
    ''' Pixels moved per frame in rotation and falling; 48 / 8 gives 6 frames per cell.
    ''' </summary>
    Private ScrollStep As Integer = 8
    ''' <summary>
    ''' Pixels taken off T_Count per ProTimer tick; ProTimer2_Tick raises it to 2 after 360 seconds.
    ''' </summary>
    Private CountDown As Integer = 1
    Private r As New StringBuilder(256)

    '機動用関連変数
    Private ck, ck2, al, fps(1), tc(1), wait(1), wt As Integer
    ''' <summary>
    ''' mozi_i is 1 while KeyBuf ends in the cursor "_"; name_i is the number of name characters;
    ''' flipfg, set by ref_check, selects Flip (1) or a timed BltFast copy (0) to show each frame.
    ''' </summary>
    Private mozi_i, name_i, flipfg As Integer
    ''' <summary>
    ''' timeGetTime of the last suspend or deactivation; Form1_Activated refuses to resume within
    ''' 1000 ms of it.
    ''' </summary>
    Private actime As Integer
    Private dummy As String
    ''' <summary>
    ''' Set to 1 once a finished game has been ranked, so a later ProTimer tick with T_Count still
    ''' at or below 0 does not shift the ranking again; Reset clears it.
    ''' </summary>
    Private scck As Integer
    ''' <summary>
    ''' lparam is the WM_HOTKEY lParam expected for Alt+Tab, set in WndProc on each message.
    ''' </summary>
    Private lparam, lparam2 As IntPtr

    '機動用関連変数(DirectX用)
    Dim objDX As New DxVBLib.DirectX7
    Dim objDD As DxVBLib.DirectDraw7
    ''' <summary>
    ''' PrimDD is the primary surface with one attached back buffer SecDD, into which every frame is
    ''' drawn; RecDD is a 640x480 offscreen surface used to compose the logo screen.
    ''' </summary>
    Dim PrimDD, SecDD, RecDD As DxVBLib.DirectDrawSurface7
    ''' <summary>
    ''' Sprite sheets loaded by init2: ChipDD holds 48-pixel tiles (balls, cursor frame corners at x
    ''' 816 to 1008, title arrow at x 431 to 479); BackDD and BreakDD each stack three 480-row
    ''' screens; MoziDD holds ten 16-pixel digits; Mozi2DD and ResultDD hold text panels cut out by
    ''' source rectangle.
    ''' </summary>
    Dim ChipDD, BackDD, TimebarDD, MoziDD, Mozi2DD, BreakDD, ResultDD As DxVBLib.DirectDrawSurface7
    Dim ddsd_Prim, ddsd_Sec, ddsd_Rec As DxVBLib.DDSURFACEDESC2
    Dim ddsd_Chip, ddsd_Back, ddsd_Timebar As DxVBLib.DDSURFACEDESC2
    Dim ddsd_Mozi, ddsd_Mozi2, ddsd_Break, ddsd_Result As DxVBLib.DDSURFACEDESC2
    Dim bInit As Boolean
    Dim DS As DxVBLib.DirectSound
    ''' <summary>
    ''' Sound buffers by index: 0 logo, 1 rotation, 2 removal, 3 game over, 4 title loop, 5 play
    ''' loop.
    ''' </summary>
    Dim DS_Buffer(6) As DxVBLib.DirectSoundBuffer
    Dim bufDesc1, bufDesc2, bufDesc3, bufDesc4, bufDesc5, bufDesc6 As DxVBLib.DSBUFFERDESC
    Dim wavFmt1, wavFmt2, wavFmt3, wavFmt4, wavFmt5, wavFmt6 As DxVBLib.WAVEFORMATEX
    ' BltFast flags that skip source pixels matching the color key.
    Private Const KEYED_BLTFAST As DxVBLib.CONST_DDBLTFASTFLAGS = DxVBLib.CONST_DDBLTFASTFLAGS.DDBLTFAST_SRCCOLORKEY Or DxVBLib.CONST_DDBLTFASTFLAGS.DDBLTFAST_WAIT

    '初期化処理
    Private Sub Form1_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' The handlers are attached before anything can start the timers, and the order below
        ' matters: timer resolution, display, surfaces and sounds, ranking file and boards all
        ' exist before ref_check and LoopBlt draw.
        AddHandler ProTimer.Elapsed, AddressOf ProTimer_Tick
        AddHandler ProTimer2.Elapsed, AddressOf ProTimer2_Tick
        AddHandler ProTimer3.Elapsed, AddressOf ProTimer3_Tick
        timeBeginPeriod(1)
        init()
        init2()
        LoadFile()
        ' Fills a first board and reserve at level 1 so the board state exists behind the title;
        ' Reset deals both again when a game starts.
        Ball_Set()
        FollBall_Set()
        ' Starts on the title screen; Count is still 0, so OP_blt first shows the logo.
        playfg = 4
        Select Case System.Environment.OSVersion.Platform
            Case PlatformID.Win32NT
                ' NT系OS（Windows NT、Windows 2000、Windows XP）
                RegisterHotKey(Me.Handle, &H37D, MOD_ALT, VK_TAB)
            Case PlatformID.Win32Windows
                ' Win32系OS（Windows 98 、Windows Me等）95以降
                SystemParametersInfo(SPI_SCREENSAVERRUNNING, True, dummy, 0)
        End Select
        ' Measures the display refresh rate before choosing how LoopBlt paces frames.
        ref_check()
        ' LoopBlt runs the game until dxfg becomes 1, so this Load handler does not return while
        ' the game is on screen; DoEvents inside it keeps input and window events flowing.
        LoopBlt()
    End Sub

    ''' <summary>
    ''' Builds a hotkey id with the key in the low byte and the modifier above it, for example Tab
    ''' (9) with Alt (1) gives 9 Or 256 = 265, stores in lparam2 the lParam that WM_HOTKEY carries
    ''' for the same pair, and reports whether registration succeeded. The four-argument calls in
    ''' this class bind to the shared RegisterHotKey, not to this overload.
    ''' </summary>
    Private Function RegisterHotKey(ByVal hWnd As IntPtr, ByVal key As Keys, ByVal modifier As KeyModifiers, ByRef id As Integer, ByRef lParam As IntPtr) As Boolean
        id = CInt(key) Or (CInt(modifier) * 256) '一意のIDを生成するため、キーコードとモディファイア キーコードを連結する。
        Me.lparam2 = New IntPtr(CInt(modifier) Or (CInt(key) * 65536))
        Dim ret As Integer = Form1.RegisterHotKey(hWnd, id, modifier, key)
        Return ret <> 0
    End Function


    ''' <summary>
    ''' Renders frames until dxfg is 1: each pass draws the scene into SecDD with blt and shows it,
    ''' counting frames per second in fps along the way.
    ''' </summary>
    Private Sub LoopBlt()
        Dim r1 As DxVBLib.RECT
        r1.Right = 640
        r1.Bottom = 480
        ' tc(0) starts the current one-second window; once more than 999 ms have passed, fps(1)
        ' takes the frame count and a new window begins.
        tc(0) = timeGetTime
        Do

            Try
                ' Application.Exit disposes the form without ending this loop, so the program
                ' ends here.
                If IsDisposed Then End
                If dxfg = 1 Then Exit Do

                Select Case flipfg
                    ' Without a usable vertical sync, FPSWait holds each frame to 16 ms counted
                    ' from wait(0), the stamp taken just before the previous blt, and the finished
                    ' back buffer is copied to the primary surface.
                    Case 0
                        wait(1) = timeGetTime
                        FPSWait()
                        fps(0) += 1
                        If wait(1) - tc(0) > 999 Then
                            fps(1) = fps(0)
                            fps(0) = 0
                            tc(0) = wait(1)
                        End If
                        wait(0) = timeGetTime
                        blt()
                        PrimDD.BltFast(0, 0, SecDD, r1, DxVBLib.CONST_DDBLTFASTFLAGS.DDBLTFAST_WAIT)
                    ' With a refresh rate near 60 Hz, Flip with DDFLIP_WAIT waits for the display
                    ' itself, so no timed wait is needed.
                    Case 1
                        wait(1) = timeGetTime
                        fps(0) += 1
                        If wait(1) - tc(0) > 999 Then
                            fps(1) = fps(0)
                            fps(0) = 0
                            tc(0) = wait(1)
                        End If
                        wait(0) = timeGetTime
                        blt()
                        PrimDD.Flip(Nothing, DxVBLib.CONST_DDFLIPFLAGS.DDFLIP_WAIT)
                End Select
                ' Lets window messages run between frames; key, mouse, activation and close
                ' handlers run here on this thread, so they can change playfg, dxfg and the board
                ' between two frames.
                Application.DoEvents()

            Catch
                ' Any failure while drawing, such as a DirectDraw call raising an error, releases
                ' the display and ends the application.
                dxfg = 1
                timeEndPeriod(1)
                EndProgram()
                Application.Exit()
            End Try

        Loop
    End Sub

    ''' <summary>
    ''' Pads the frame to 16 ms after wait(0). Example: 6 ms elapsed gives wt = 10, so it sleeps 1
    ''' ms and then yields with Sleep(0) until 16 ms have passed; 13 ms elapsed (wt = 3) only
    ''' yields; 16 ms or more returns at once.
    ''' </summary>
    Private Sub FPSWait()
        ' wait(0) is 0 before the first frame has been stamped, so there is nothing to wait for.
        If wait(0) = 0 Then Exit Sub
        wait(1) = timeGetTime
        wt = 16 - (wait(1) - wait(0))
        Select Case wt
            Case Is <= 0
            Case Is < 5
                Do While wait(1) - wait(0) < 16
                    Sleep(0)
                    wait(1) = timeGetTime
                Loop
            Case Is >= 5
                Sleep(1)
                Do While wait(1) - wait(0) < 16
                    Sleep(0)
                    wait(1) = timeGetTime
                Loop
        End Select
    End Sub

    ''' <summary>
    ''' Reads hiscore.txt as written by SaveFile, one row per line with four comma-separated fields;
    ''' names cannot contain a comma because keys_KeyPress drops it, so the three IndexOf calls
    ''' split each line exactly.
    ''' </summary>
    Private Sub LoadFile()

        If System.IO.File.Exists(HS_fn) = True Then
            Dim ckk(2) As Integer
            Dim line As String
            Dim i As Integer
            Dim j As Integer
            FileOpen(2, HS_fn, OpenMode.Input)

            Do While EOF(2) <> True
                line = LineInput(2)
                ' An empty row is saved as ",,," so short lines count as empty; only the score
                ' column is cleared, which is the column Ranking_blt and ProTimer_Tick test for an
                ' unused row.
                If line.Length <= 5 Then
                    For i = 0 To 3
                        hiscore(j, 0) = ""
                    Next
                Else
                    ckk(0) = line.IndexOf(",", 0)
                    ckk(1) = line.IndexOf(",", ckk(0) + 1)
                    ckk(2) = line.IndexOf(",", ckk(1) + 1)
                    hiscore(j, 0) = line.Substring(0, ckk(0))
                    hiscore(j, 1) = line.Substring(ckk(0) + 1, ckk(1) - ckk(0) - 1)
                    hiscore(j, 2) = line.Substring(ckk(1) + 1, ckk(2) - ckk(1) - 1)
                    hiscore(j, 3) = line.Substring(ckk(2) + 1, line.Length - ckk(2) - 1)
                End If
                j += 1
            Loop
            FileClose(2)
        End If
    End Sub

    ''' <summary>
    ''' Rewrites all ten rows, empty ones included, in the format LoadFile reads; the file's first
    ''' line is rank 1.
    ''' </summary>
    Private Sub SaveFile()
        Dim i As Integer
        FileOpen(1, HS_fn, OpenMode.Output)
        For i = 0 To 9
            Print(1, hiscore(i, 0) & "," & hiscore(i, 1) & "," & hiscore(i, 2) & "," & hiscore(i, 3) & vbNewLine)
        Next
        FileClose(1)
    End Sub

    ''' <summary>
    ''' Marks every horizontal and vertical run of three equal colors in els, then either starts a
    ''' removal, one more chain step, or, when no run is found and no bomb is pending, ends the move
    ''' and hands the board back to the player.
    ''' </summary>
    Public Sub Check()

        Dim rf As Integer = 0
        Dim i, j As Integer

        For j = 0 To 7
            For i = 0 To 7
                ' Cells with both indexes below 6 test both directions; in the last two columns
                ' only the vertical run fits and in the last two rows only the horizontal one; the
                ' bottom-right 2x2 corner starts no run. Runs of four or five are caught as
                ' overlapping triples that set the same cells to 1 again.
                If i < 6 And j < 6 Then
                    If haiti(i, j) = haiti(i + 1, j) And haiti(i, j) = haiti(i + 2, j) Then
                        els(i, j) = 1
                        els(i + 1, j) = 1
                        els(i + 2, j) = 1
                        rf = 1
                    End If
                    If haiti(i, j) = haiti(i, j + 1) And haiti(i, j) = haiti(i, j + 2) Then
                        els(i, j) = 1
                        els(i, j + 1) = 1
                        els(i, j + 2) = 1
                        rf = 1
                    End If
                ElseIf i > 5 And j < 6 Then
                    If haiti(i, j) = haiti(i, j + 1) And haiti(i, j) = haiti(i, j + 2) Then
                        els(i, j) = 1
                        els(i, j + 1) = 1
                        els(i, j + 2) = 1
                        rf = 1
                    End If
                ElseIf i < 6 And j > 5 Then
                    If haiti(i, j) = haiti(i + 1, j) And haiti(i, j) = haiti(i + 2, j) Then
                        els(i, j) = 1
                        els(i + 1, j) = 1
                        els(i + 2, j) = 1
                        rf = 1
                    End If
                End If
            Next
        Next

        ' delfg = 3 comes from Bomb_Set, which has already marked random cells, so the removal
        ' proceeds even without a run.
        If rf = 1 Or delfg = 3 Then
            'Continuation Ball Exists.
            Dim fp As Integer
            ' The time bar stops draining for the whole removal and fall; the else branch restarts
            ' it.
            ProTimer.Stop()
            els_Count = 0
            ' Each pass that removes something is one more chain step; Up squares it in the score.
            rensa += 1
            For j = 0 To 7
                For i = 0 To 7
                    If els(i, j) = 1 Then els_Count += 1
                Next
            Next

            ' For every marked cell, each unmarked ball above it in the same column must fall one
            ' more row, and every reserve ball of that column one more row. Example: rows 3, 4 and
            ' 5 of a column marked give BallMove 3 to rows 0 to 2 and FollMove 3 to the whole
            ' reserve column.
            For j = 7 To 1 Step -1
                For i = 7 To 0 Step -1
                    If els(i, j) = 1 Then
                        For fp = 0 To j - 1
                            If els(i, fp) = 0 Then BallMove(i, fp) += 1
                        Next
                        For fp = 0 To 7
                            FollMove(i, fp) += 1
                        Next
                    End If
                Next
            Next

            ' Row 0 has no balls above it, so the loop above skips it, but a removal there still
            ' lets the reserve drop one row.
            For i = 7 To 0 Step -1
                If els(i, 0) = 1 Then
                    For fp = 0 To 7
                        FollMove(i, fp) += 1
                    Next
                End If
            Next

            ' Builds the final board in d_haiti by copying each falling ball down by its count;
            ' scanning from the bottom up writes each destination before its source row is itself
            ' overwritten, since sources lie above destinations.
            For j = 7 To 0 Step -1
                For i = 7 To 0 Step -1
                    If BallMove(i, j) <> 0 Then d_haiti(i, j + BallMove(i, j)) = d_haiti(i, j)
                Next
            Next
            ' Reserve balls whose drop carries them past the reserve bottom land at row j +
            ' FollMove - 8. Example: FollMove 3 puts reserve rows 5, 6 and 7 at board rows 0, 1
            ' and 2, and the lower reserve rows stay hidden.
            For j = 7 To 0 Step -1
                For i = 7 To 0 Step -1
                    If FollMove(i, j) <> 0 Then
                        If j + FollMove(i, j) > 7 Then
                            d_haiti(i, j + FollMove(i, j) - 8) = FollBall(i, j)
                        End If
                    End If
                Next
            Next
            ' Small_blt draws the removal next.
            delfg = 1
            d_rensa = rensa
        Else
            'there are no Ball.
            If Max_rensa < rensa Then Max_rensa = rensa
            rensa = 0
            Array.Clear(els, 0, els.Length)
            ClickMouse = 0
            delfg = 0
            ProTimer.Start()
        End If
    End Sub

    ''' <summary>
    ''' Scores the removal just animated. Example: level 1, three balls, first step (rensa 1) gives
    ''' (0 + 1) * 1 * 1 * 10 + 0 = 10; level 2, four balls, rensa 2 gives (1 + 2) * 4 * 10 + 1 * 2 *
    ''' 10 = 140.
    ''' </summary>
    Public Sub Up()
        score += (((els_Count - 3) + Level) * rensa * rensa * 10) + ((Level - 1) * rensa * 10)

        ' Pending time-bar growth: level 1, three balls, rensa 1 adds (3 + 1) * 1 + 1 * 1 = 5
        ' pixels, which Timebar_blt adds one per frame.
        T_up_Count += (((els_Count + 1) * rensa) + (Level * rensa))
        ' After Reset both entries are 1, so bombs are awarded at 10000, 30000, 60000, 100000
        ' points and so on, the gap growing by 10000 each time; one call awards at most one bomb.
        If score >= 10000 * b_up(1) Then
            Bomb += 1
            b_up(0) += 1
            b_up(1) += b_up(0)
        End If

    End Sub

    ''' <summary>
    ''' Fills the board with random colors 1 to Level + b_count, rerolling any ball that would
    ''' complete a run of three with the two balls before it, so a freshly dealt board holds no
    ''' removable run.
    ''' </summary>
    Private Sub Ball_Set()

        Dim i, j, cc As Integer

        Randomize()

        For j = 0 To 7
            For i = 0 To 7
                ' Rnd returns a value in [0, 1), so Int((Level + b_count) * Rnd() + 1) at level 1
                ' gives 1 to 6.
                cc = Int((Level + b_count) * Rnd() + 1)

                ' This block checks the two previous cells along the second index and the next
                ' block along the first; a reroll in one can recreate the other run, so the third
                ' block keeps rerolling until neither forms.
                If i > 1 Then
                    If haiti(j, i - 1) = cc And haiti(j, i - 2) = cc Then
                        Do While haiti(j, i - 1) = cc And haiti(j, i - 2) = cc
                            cc = Int((Level + b_count) * Rnd() + 1)
                        Loop

                    End If
                End If

                If j > 1 Then
                    If haiti(j - 1, i) = cc And haiti(j - 2, i) = cc Then
                        Do While haiti(j - 1, i) = cc And haiti(j - 2, i) = cc
                            cc = Int((Level + b_count) * Rnd() + 1)
                        Loop
                    End If
                End If

                If i > 1 And j > 1 Then
                    If haiti(j, i - 1) = cc And haiti(j, i - 2) = cc Or _
                       haiti(j - 1, i) = cc And haiti(j - 2, i) = cc Then

                        Do While haiti(j, i - 1) = cc And haiti(j, i - 2) = cc Or _
                                 haiti(j - 1, i) = cc And haiti(j - 2, i) = cc
                            cc = Int((Level + b_count) * Rnd() + 1)
                        Loop

                    End If

                End If

                haiti(j, i) = cc

            Next
        Next

    End Sub

    ''' <summary>
    ''' Refills the reserve above the board. Below level 19 it uses fewer colors than Ball_Set, 1 to
    ''' Level \ 2 + b_count, so 1 to 5 at level 1 and 1 to 7 at level 4; from level 19 on it uses 1
    ''' to 15.
    ''' </summary>
    Private Sub FollBall_Set()
        Dim i, j As Integer

        Randomize()

        For i = 0 To 7
            For j = 0 To 7
                If Level < 19 Then
                    FollBall(i, j) = Int(((Level \ 2) + b_count) * Rnd() + 1)
                Else
                    FollBall(i, j) = Int((16 - 1) * Rnd() + 1)
                End If
            Next
        Next


    End Sub
    ''' <summary>
    ''' Marks Level * 2 + 6 distinct random cells for removal, 8 at level 1, and runs Check with
    ''' delfg = 3 so they go through the normal removal and fall. At level 29 this is 64, the whole
    ''' board; from level 30 on the count would exceed the 64 cells and the loop could not finish,
    ''' so the whole board is marked directly.
    ''' </summary>
    Private Sub Bomb_Set()

        Dim i, j, cc As Integer

        Randomize()
        If Level > 29 Then
            For i = 0 To 7
                For j = 0 To 7
                    els(i, j) = 1
                Next
            Next
        Else
            Do While cc <> (Level * 2) + 6
                j = Int(8 * Rnd())
                i = Int(8 * Rnd())
                ' Retries until it hits an unmarked cell; it relies on els being clear, as Check
                ' leaves it whenever it sets delfg back to 0.
                If els(i, j) = 0 Then
                    els(i, j) = 1
                    cc += 1
                End If
            Loop
        End If

        delfg = 3
        Check()
    End Sub

    ''' <summary>
    ''' Prepares a new game from the title screen: clears score, chain, bomb and name state,
    ''' restores the starting bar, interval and drain, and deals a new board and reserve; the timers
    ''' stay stopped until ready_blt starts them.
    ''' </summary>
    Private Sub Reset()
        scck = 0
        Count = 0
        count2 = 0
        score = 0
        b_up(0) = 1
        b_up(1) = 1
        d_rensa = 0
        Max_rensa = 0
        KeyBuf = ""
        mozi_i = 0
        Level = 1
        T_Count = Def_Count
        Keika = 0
        ProTimer.Interval = 500
        CountDown = 1
        Bomb = 0
        Ball_Set()
        FollBall_Set()
        ProTimer.Stop()
        ProTimer2.Stop()
    End Sub

    '機動系
    Private Sub keys_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles MyBase.KeyDown

        ' Ctrl and Alt held together quit at once on any key press.
        If (GetAsyncKeyState(VK_CONTROL) And GetAsyncKeyState(Keys.Menu)) Then
            timeEndPeriod(1)
            EndProgram()
            Application.Exit()
        End If

        Select Case e.KeyCode
            ' An IME key code turns the form's IME off and sends a press and a release of the
            ' keypad separator key.
            Case Keys.ProcessKey
                Me.ImeMode = Windows.Forms.ImeMode.Off
                keybd_event(VK_SEPARATOR, 0, 0, 0)
                keybd_event(VK_SEPARATOR, 0, KEYEVENTF_KEYUP, 0)

            Case Keys.Escape
                timeEndPeriod(1)
                EndProgram()
                Application.Exit()

            ' Space toggles pause during play only; pausing stops the music and both timers, so
            ' neither the bar nor the elapsed seconds advance, and picks one of the two pause
            ' screens at random.
            Case Keys.Space
                If playfg = 0 Then
                    Randomize()
                    break = Int(2 * Rnd())
                    playfg = 2
                    SndCtrl("stop")
                    ProTimer.Stop()
                    ProTimer2.Stop()
                ElseIf playfg = 2 Then
                    playfg = 0
                    SndCtrl("play")
                    ProTimer.Start()
                    ProTimer2.Start()
                End If

            ' A key pressed with Alt alone held, Alt itself aside, suspends the game; Ctrl+Alt is
            ' the quit above.
            Case If(e.Modifiers = Keys.Alt And e.KeyCode <> Keys.Menu, e.KeyCode, -1)
                dxfg = 1
                EndProgram()
                Me.WindowState = FormWindowState.Minimized

            ' These four keys act only when a file named soundstop.ini exists in the working
            ' directory: F12 stops the bar, Up makes it drain every 50 ms, Down restores 500 ms,
            ' and Right adds a bomb.
            Case Keys.F12
                If System.IO.File.Exists("soundstop.ini") Then
                    ProTimer.Stop()
                End If

            Case Keys.Up
                If System.IO.File.Exists("soundstop.ini") Then
                    ProTimer.Stop()
                    ProTimer.Interval = 50
                    ProTimer.Start()
                End If

            Case Keys.Down
                If System.IO.File.Exists("soundstop.ini") Then
                    ProTimer.Stop()
                    ProTimer.Interval = 500
                    ProTimer.Start()
                End If

            Case Keys.Right
                If System.IO.File.Exists("soundstop.ini") Then
                    Bomb += 1
                End If

        End Select
    End Sub

    ''' <summary>
    ''' Edits the name on the game-over screen once the entry panel is up, past count2 3720; the
    ''' lock keeps ProTimer3 from adding or removing the cursor while KeyBuf is being rebuilt.
    ''' </summary>
    Private Sub keys_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles MyBase.KeyPress
        If playfg = 3 AndAlso count2 > 3720 Then
            Dim Ks As String
            Dim i As Integer
            Dim code, nameWidth As Integer

            SyncLock KeyLock
                Select Case e.KeyChar
                    ' Enter fills ranking row HS_check, already freed by ProTimer_Tick, strips the
                    ' cursor if it is shown, saves the file and goes to the title menu; Count =
                    ' 1024 skips the logo.
                    Case ControlChars.Cr
                        ProTimer3.Stop()
                        hiscore(HS_check, 0) = score
                        If mozi_i = 1 Then KeyBuf = Mid(KeyBuf, 1, KeyBuf.Length - 1)
                        hiscore(HS_check, 1) = KeyBuf
                        hiscore(HS_check, 2) = Level
                        hiscore(HS_check, 3) = Max_rensa
                        SaveFile()
                        name_i = 0

                        Count = 1024
                        playfg = 4
                        DS_Buffer(4).SetCurrentPosition(0)
                        DS_Buffer(4).Play(DxVBLib.CONST_DSBPLAYFLAGS.DSBPLAY_LOOPING)
                    Case ControlChars.Back
                        ' name_i counts characters; with one left the name empties, otherwise the
                        ' first name_i - 1 characters are kept, which also drops a trailing
                        ' cursor, so mozi_i returns to 0.
                        If name_i = 0 Then
                        ElseIf name_i = 1 Then
                            KeyBuf = ""
                            mozi_i = 0
                            name_i = 0
                        Else
                            KeyBuf = Mid(KeyBuf, 1, name_i - 1)
                            mozi_i = 0
                            name_i -= 1
                        End If
                    ' A comma would split the row when hiscore.txt is read back; Tab is ignored as
                    ' well.
                    Case ","c
                    Case ControlChars.Tab
                    Case Else
                        ' The candidate is the current name plus the new character; when the
                        ' cursor is shown, taking only the first name_i characters cuts it off.
                        If name_i = 0 Then
                            Ks = e.KeyChar.ToString
                        Else
                            If mozi_i = 0 Then
                                Ks = KeyBuf & e.KeyChar.ToString
                            Else
                                Ks = Mid(KeyBuf, 1, name_i) & e.KeyChar.ToString
                                mozi_i = 0
                            End If
                        End If
                        mozi_i = 0
                        ' Rebuilds the accepted name character by character within a width budget
                        ' below 15: codes outside 0 to 255, as Asc gives for double-byte
                        ' characters, count 2, others 1. Example: with 14 single-byte characters a
                        ' 15th gives 14 + 1, not below 15, so the name stays at 14 characters and
                        ' the Select is left.
                        For i = 1 To Len(Ks)
                            code = Asc(Mid(Ks, i, 1))
                            If code < 0 Or code > 255 Then
                                If nameWidth + 2 < 15 Then
                                    nameWidth += 2
                                    name_i = i
                                    KeyBuf = Mid(Ks, 1, i)
                                Else
                                    name_i = i - 1
                                    KeyBuf = Mid(Ks, 1, i - 1)
                                    Exit Select
                                End If
                            Else
                                If nameWidth + 1 < 15 Then
                                    nameWidth += 1
                                    name_i = i
                                    KeyBuf = Mid(Ks, 1, i)
                                Else
                                    name_i = i - 1
                                    KeyBuf = Mid(Ks, 1, i - 1)
                                    Exit Select
                                End If
                            End If
                        Next

                End Select
            End SyncLock
        End If

    End Sub

    ''' <summary>
    ''' The last mouse position serves the click tests and the hover drawing in OP_blt and waku_blt.
    ''' </summary>
    Private Sub Table_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles MyBase.MouseMove
        Pos_X = e.X
        Pos_Y = e.Y
    End Sub

    Private Sub Table_Click(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles MyBase.MouseDown
        If playfg = 0 Then
            ' Board area: cells start at (37, 35) and are 48 pixels wide. Example: x = 400 gives
            ' (400 - 37) \ 48 = 7, clamped to 6 so the 2x2 block stays inside the 8x8 board.
            If Pos_X > 36 And Pos_X < 420 And Pos_Y > 34 And Pos_Y < 418 Then
                ' A nonzero ClickMouse means a move is still animating; Check resets it to 0 when
                ' the board settles.
                If ClickMouse <> 0 Then Exit Sub
                If e.Button = Windows.Forms.MouseButtons.Left Then ClickMouse = 1
                If e.Button = Windows.Forms.MouseButtons.Right Then ClickMouse = 2
                kaiten(0) = (Pos_X - 37) \ 48
                kaiten(1) = (Pos_Y - 35) \ 48
                If kaiten(0) = 7 Then kaiten(0) = 6
                If kaiten(1) = 7 Then kaiten(1) = 6
                ' Rewinds before playing, since a DirectSound buffer otherwise continues from
                ' where it last stopped.
                DS_Buffer(1).SetCurrentPosition(0)
                DS_Buffer(1).Play(DxVBLib.CONST_DSBPLAYFLAGS.DSBPLAY_DEFAULT)


            ElseIf Pos_X > 444 And Pos_X < 613 And Pos_Y > 368 And Pos_Y < 427 Then
                If ClickMouse <> 0 Then Exit Sub
                If delfg <> 0 Then Exit Sub
                If Bomb = 0 Then Exit Sub
                delfg = 3
                ClickMouse = 1
                Bomb -= 1
                Bomb_Set()
            End If

        ElseIf playfg = 4 AndAlso Count > 1024 Then

            If Pos_X > 256 And Pos_X < 381 And Pos_Y > 234 And Pos_Y < 282 Then
                ' Start: fresh game state, then the ready animation (playfg 1, idofg 1) from Count
                ' 0.
                Reset()
                DS_Buffer(4).Stop()
                idofg = 1
                Count = 0
                playfg = 1
            ElseIf Pos_X > 240 And Pos_X < 396 And Pos_Y > 298 And Pos_Y < 348 Then
                playfg = 5
            ElseIf Pos_X > 271 And Pos_X < 362 And Pos_Y > 362 And Pos_Y < 412 Then
                DS_Buffer(4).Stop()
                EndProgram()
                Application.Exit()
            End If

        ElseIf playfg = 5 Then
            ' Back from the ranking; Count = 1024 makes OP_blt draw the menu without the logo.
            If Pos_X > 259 And Pos_X < 382 And Pos_Y > 423 And Pos_Y < 458 Then
                playfg = 4
                Count = 1024
            End If
        End If
    End Sub

    ''' <summary>
    ''' Runs on a pool thread each interval: takes CountDown pixels off the bar and, once it reaches
    ''' 0 or less, ends the game and finds the ranking row for the score.
    ''' </summary>
    Private Sub ProTimer_Tick(ByVal source As Object, ByVal e As System.Timers.ElapsedEventArgs)
        Threading.Interlocked.Add(T_Count, -CountDown)
        If T_Count <= 0 Then
            Dim tfg_a As Integer
            ProTimer.Stop()
            ProTimer2.Stop()
            playfg = 3

            ' Only the first tick to end a game ranks it; a System.Timers.Timer can still raise
            ' Elapsed after Stop.
            If scck = 1 Then Exit Sub

            ' Rows compare by numeric value: the first empty row or the first row with a lower
            ' score wins, so a tie ranks below the existing entry; a zero score or no such row
            ' gives HS_check = 10, meaning no entry.
            If score <> 0 Then
                scck = 1
                For tfg_a = 0 To 9
                    If hiscore(tfg_a, 0) = "" Then
                        HS_check = tfg_a
                        Exit For
                    Else
                        If score > hiscore(tfg_a, 0) Then
                            HS_check = tfg_a
                            Exit For
                        Else
                            HS_check = 10
                        End If
                    End If
                Next
            ElseIf score = 0 Then
                HS_check = 10
            End If

            ' Moves rows HS_check to 8 down one place, dropping row 9, so row HS_check is free for
            ' keys_KeyPress to fill. Example: HS_check 3 copies row 8 to 9, 7 to 8, and so on down
            ' to 3 to 4; at 9 nothing needs moving.
            If HS_check < 9 Then
                For tfg_a = 8 To HS_check Step -1
                    hiscore(tfg_a + 1, 0) = hiscore(tfg_a, 0)
                    hiscore(tfg_a + 1, 1) = hiscore(tfg_a, 1)
                    hiscore(tfg_a + 1, 2) = hiscore(tfg_a, 2)
                    hiscore(tfg_a + 1, 3) = hiscore(tfg_a, 3)
                Next
            End If
        End If
    End Sub

    ''' <summary>
    ''' Speeds up the bar by elapsed play seconds: from 90 s the interval shortens from 500 ms to 90
    ''' ms at 300 s, and at 360 s each tick removes 2 pixels. Example: at 300 s the bar loses about
    ''' 1000 / 90, some 11 pixels a second, and from 360 s about 22.
    ''' </summary>
    Private Sub ProTimer2_Tick(ByVal source As Object, ByVal e As System.Timers.ElapsedEventArgs)
        Keika += 1
        Select Case Keika
            Case 60
                ProTimer.Stop()
                ProTimer.Interval = 500
                ProTimer.Start()
            Case 90
                ProTimer.Stop()
                ProTimer.Interval = 400
                ProTimer.Start()
            Case 120
                ProTimer.Stop()
                ProTimer.Interval = 300
                ProTimer.Start()
            Case 150
                ProTimer.Stop()
                ProTimer.Interval = 250
                ProTimer.Start()
            Case 180
                ProTimer.Stop()
                ProTimer.Interval = 200
                ProTimer.Start()
            Case 240
                ProTimer.Stop()
                ProTimer.Interval = 150
                ProTimer.Start()
            Case 300
                ProTimer.Stop()
                ProTimer.Interval = 90
                ProTimer.Start()
            Case 360
                CountDown = 2
        End Select
    End Sub

    ''' <summary>
    ''' Every 500 ms adds or removes the trailing "_" of the name, mozi_i recording which;
    ''' keys_KeyPress relies on mozi_i to strip it.
    ''' </summary>
    Private Sub ProTimer3_Tick(ByVal source As Object, ByVal e As System.Timers.ElapsedEventArgs)
        SyncLock KeyLock
            If mozi_i = 0 Then
                mozi_i = 1
                KeyBuf += "_"
            Else
                mozi_i = 0
                KeyBuf = Mid(KeyBuf, 1, KeyBuf.Length - 1)
            End If
        End SyncLock
    End Sub
    ''' <summary>
    ''' Releases exclusive full-screen mode and the task-switch hooks: restores the display mode,
    ''' returns the window to normal cooperative level, and undoes the Alt+Tab hotkey or the
    ''' screen-saver flag. It serves both quitting and suspending; bInit = False makes init and
    ''' init2 rebuild everything on resume.
    ''' </summary>
    Public Sub EndProgram()

        bInit = False

        ' ディスプレイモードを元に戻す
        objDD.RestoreDisplayMode()
        objDD.SetCooperativeLevel(Me.Handle.ToInt32, DxVBLib.CONST_DDSCLFLAGS.DDSCL_NORMAL)
        Select Case System.Environment.OSVersion.Platform
            Case PlatformID.Win32NT
                ' NT系OS（Windows NT、Windows 2000、Windows XP）
                UnregisterHotKey(Me.Handle, &H37D)
            Case PlatformID.Win32Windows
                ' Win32系OS（Windows 98 、Windows Me等）95以降
                SystemParametersInfo(SPI_SCREENSAVERRUNNING, False, dummy, 0)
        End Select
    End Sub

    ''' <summary>
    ''' "play" resumes the loop belonging to the current screen, main music while playing and title
    ''' music on the title, without rewinding; "stop" halts both loops.
    ''' </summary>
    Public Sub SndCtrl(ByVal sender As String)
        Select Case sender
            Case "play"
                Select Case playfg
                    Case 0
                        DS_Buffer(5).Play(DxVBLib.CONST_DSBPLAYFLAGS.DSBPLAY_LOOPING)
                    Case 1, 2, 3
                    Case 4
                        DS_Buffer(4).Play(DxVBLib.CONST_DSBPLAYFLAGS.DSBPLAY_LOOPING)
                End Select
            Case "stop"
                DS_Buffer(4).Stop()
                DS_Buffer(5).Stop()
        End Select
    End Sub

    ''' <summary>
    ''' Catches the Alt+Tab hotkey (WM_HOTKEY is &amp;H312) and suspends the game as
    ''' Form1_Deactivate does; that message is consumed, and every other message goes to the base
    ''' handler.
    ''' </summary>
    Protected Overrides Sub WndProc(ByRef m As Message)
        Me.lparam = New IntPtr(&H90000 + 1)

        If m.Msg = &H312 Then
            If m.LParam.Equals(lparam) Then
                If dxfg = 0 Then
                    dxfg = 1
                    SndCtrl("stop")
                    EndProgram()
                    Me.WindowState = FormWindowState.Minimized
                    ' Stamp that lets Form1_Activated ignore an activation right after the
                    ' suspend.
                    actime = timeGetTime()
                End If
                Exit Sub
            End If
        End If
        MyBase.WndProc(m)
    End Sub

    ''' <summary>
    ''' Resumes after a suspend: within a second of it the window is minimized again; otherwise
    ''' DirectX is rebuilt, the hotkey or screen-saver flag set again, the music resumed, and
    ''' LoopBlt runs the game from inside this handler until the next suspend or quit.
    ''' </summary>
    Private Sub Form1_Activated(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Activated
        Try

            If dxfg = 1 Then

                If timeGetTime() - actime < 1000 Then
                    dxfg = 1
                    EndProgram()
                    Me.WindowState = FormWindowState.Minimized
                    Exit Sub
                End If

                init()
                init2()
                dxfg = 0
                Me.WindowState = FormWindowState.Maximized
                SecDD.SetForeColor(System.Drawing.ColorTranslator.ToOle(System.Drawing.Color.Black))


                Select Case System.Environment.OSVersion.Platform
                    Case PlatformID.Win32NT
                        ' NT系OS（Windows NT、Windows 2000、Windows XP）
                        RegisterHotKey(Me.Handle, &H37D, MOD_ALT, VK_TAB)
                    Case PlatformID.Win32Windows
                        ' Win32系OS（Windows 98 、Windows Me等）95以降
                        SystemParametersInfo(SPI_SCREENSAVERRUNNING, True, dummy, 0)
                End Select

                SndCtrl("play")
                LoopBlt()
            End If
        Catch
            timeEndPeriod(1)
            SndCtrl("stop")
            EndProgram()
            Application.Exit()
        End Try

    End Sub

    ''' <summary>
    ''' Losing focus suspends play: LoopBlt stops at its next check of dxfg, the display is released
    ''' and the window minimized; actime is stamped even when already suspended.
    ''' </summary>
    Private Sub Form1_Deactivate(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Deactivate
        actime = timeGetTime()
        If dxfg = 0 Then
            dxfg = 1
            SndCtrl("stop")
            EndProgram()
            Me.WindowState = FormWindowState.Minimized
        End If
    End Sub

    ''' <summary>
    ''' Cleanup when the window closes; EndProgram runs only while the display is still held.
    ''' </summary>
    Private Sub Form1_Closed(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Closed
        timeEndPeriod(1)
        SndCtrl("stop")
        If dxfg = 0 Then
            EndProgram()
        End If
        Application.Exit()
    End Sub

    'DirecrX関連

    Public Sub init()
        ' Skips setup while the objects of an earlier successful init2 still exist; EndProgram
        ' clears bInit. ck records how far setup got before a failure.
        If bInit = True Then Exit Sub
        Try
            ck = 1
            objDD = objDX.DirectDrawCreate("")
            ck = 2

            ' Takes exclusive full-screen control of the window, then switches the display to
            ' 640x480 at 16 bits per pixel.
            objDD.SetCooperativeLevel(Me.Handle.ToInt32, DxVBLib.CONST_DDSCLFLAGS.DDSCL_FULLSCREEN Or _
                                  DxVBLib.CONST_DDSCLFLAGS.DDSCL_EXCLUSIVE Or _
                                  DxVBLib.CONST_DDSCLFLAGS.DDSCL_ALLOWMODEX)
            ck = 3

            objDD.SetDisplayMode(640, 480, 16, 0, DxVBLib.CONST_DDSDMFLAGS.DDSDM_DEFAULT)

            ck = 4

            ' The primary surface is created as a flip chain with one back buffer, which Flip in
            ' LoopBlt and ref_check swaps.
            ddsd_Prim.lFlags = DxVBLib.CONST_DDSURFACEDESCFLAGS.DDSD_CAPS Or _
                               DxVBLib.CONST_DDSURFACEDESCFLAGS.DDSD_BACKBUFFERCOUNT

            ck = 5


            ' プライマリーサーフェスの作成


            ddsd_Prim.ddsCaps.lCaps = DxVBLib.CONST_DDSURFACECAPSFLAGS.DDSCAPS_PRIMARYSURFACE _
                                    Or DxVBLib.CONST_DDSURFACECAPSFLAGS.DDSCAPS_FLIP _
                                    Or DxVBLib.CONST_DDSURFACECAPSFLAGS.DDSCAPS_COMPLEX

            ck = 6

            ddsd_Prim.lBackBufferCount = 1

            ck = 7

            PrimDD = objDD.CreateSurface(ddsd_Prim)

            ck = 8

            ' バックバッファの作成


            ck = 9

            Dim ddscaps As DxVBLib.DDSCAPS2
            ddscaps.lCaps = DxVBLib.CONST_DDSURFACECAPSFLAGS.DDSCAPS_BACKBUFFER
            ck = 10

            ' SecDD is that back buffer; every draw routine writes there.
            SecDD = PrimDD.GetAttachedSurface(ddscaps)

            ck = 11
            SecDD.GetSurfaceDesc(ddsd_Sec)

            ck = 12

            SecDD.SetForeColor(System.Drawing.ColorTranslator.ToOle(System.Drawing.Color.Black))

            '--- 記録用サーフェスの作成 ------------------------------------

            ck = 13

            ' RecDD is a plain 640x480 offscreen surface on which OP_blt assembles the logo
            ' screen.
            ddsd_Rec.lFlags = DxVBLib.CONST_DDSURFACEDESCFLAGS.DDSD_CAPS _
                                     Or DxVBLib.CONST_DDSURFACEDESCFLAGS.DDSD_WIDTH _
                                     Or DxVBLib.CONST_DDSURFACEDESCFLAGS.DDSD_HEIGHT

            ck = 14

            ddsd_Rec.ddsCaps.lCaps = DxVBLib.CONST_DDSURFACECAPSFLAGS.DDSCAPS_OFFSCREENPLAIN

            ck = 15

            ddsd_Rec.lWidth = 640

            ck = 16

            ddsd_Rec.lHeight = 480

            ck = 17

            RecDD = objDD.CreateSurface(ddsd_Rec)

        Catch
            EndProgram()
            Application.Exit()
        End Try
    End Sub

    ''' <summary>
    ''' Loads the sprite sheets and sounds; bInit becomes True only after all of them succeeded, and
    ''' blt draws nothing until then. Any failure releases the display and exits.
    ''' </summary>
    Public Sub init2()
        If bInit = True Then Exit Sub
        Try
            ck = 18
            '玉サ-フェス設定
            ddsd_Chip.lFlags = DxVBLib.CONST_DDSURFACEDESCFLAGS.DDSD_CAPS _
                              Or DxVBLib.CONST_DDSURFACEDESCFLAGS.DDSD_WIDTH _
                              Or DxVBLib.CONST_DDSURFACEDESCFLAGS.DDSD_HEIGHT
            ck = 19
            ddsd_Chip.ddsCaps.lCaps = DxVBLib.CONST_DDSURFACECAPSFLAGS.DDSCAPS_OFFSCREENPLAIN
            ck = 20
            ddsd_Chip.lWidth = 1008
            ck = 21
            ddsd_Chip.lHeight = 48
            ck = 22
            ' 1008 / 48 gives 21 tiles of 48x48; ball color n is the tile at x = n * 48.
            ChipDD = objDD.CreateSurfaceFromFile(".\graphics\ball.bmp", ddsd_Chip)
            ck = 23
            '背景
            ddsd_Back.lFlags = DxVBLib.CONST_DDSURFACEDESCFLAGS.DDSD_CAPS _
                           Or DxVBLib.CONST_DDSURFACEDESCFLAGS.DDSD_WIDTH _
                           Or DxVBLib.CONST_DDSURFACEDESCFLAGS.DDSD_HEIGHT
            ck = 24
            ddsd_Back.ddsCaps.lCaps = DxVBLib.CONST_DDSURFACECAPSFLAGS.DDSCAPS_OFFSCREENPLAIN
            ck = 25
            ' BackDD stacks three screens: rows 0 to 480 the play field, 480 to 960 the title, 960
            ' to 1440 the ranking.
            ddsd_Back.lWidth = 640
            ck = 26
            ddsd_Back.lHeight = 1440
            ck = 27
            BackDD = objDD.CreateSurfaceFromFile(".\graphics\back.bmp", ddsd_Back)
            ck = 28
            'タイムバー
            ddsd_Timebar.lFlags = DxVBLib.CONST_DDSURFACEDESCFLAGS.DDSD_CAPS _
                           Or DxVBLib.CONST_DDSURFACEDESCFLAGS.DDSD_WIDTH _
                           Or DxVBLib.CONST_DDSURFACEDESCFLAGS.DDSD_HEIGHT
            ck = 29
            ddsd_Timebar.ddsCaps.lCaps = DxVBLib.CONST_DDSURFACECAPSFLAGS.DDSCAPS_OFFSCREENPLAIN
            ck = 30
            ddsd_Timebar.lWidth = 400
            ck = 31
            ddsd_Timebar.lHeight = 14
            ck = 32
            TimebarDD = objDD.CreateSurfaceFromFile(".\graphics\timer.bmp", ddsd_Timebar)
            ck = 33
            '自作数字設定
            ddsd_Mozi.lFlags = DxVBLib.CONST_DDSURFACEDESCFLAGS.DDSD_CAPS _
                           Or DxVBLib.CONST_DDSURFACEDESCFLAGS.DDSD_WIDTH _
                           Or DxVBLib.CONST_DDSURFACEDESCFLAGS.DDSD_HEIGHT
            ck = 34
            ddsd_Mozi.ddsCaps.lCaps = DxVBLib.CONST_DDSURFACECAPSFLAGS.DDSCAPS_OFFSCREENPLAIN
            ck = 35
            ' Ten digits of 16 pixels, 160 wide; digit d starts at x = d * 16.
            ddsd_Mozi.lWidth = 160
            ck = 36
            ddsd_Mozi.lHeight = 32
            ck = 37
            MoziDD = objDD.CreateSurfaceFromFile(".\graphics\suuzi.bmp", ddsd_Mozi)
            ck = 38
            '自作文字サンプル設定
            ddsd_Mozi2.lFlags = DxVBLib.CONST_DDSURFACEDESCFLAGS.DDSD_CAPS _
                           Or DxVBLib.CONST_DDSURFACEDESCFLAGS.DDSD_WIDTH _
                           Or DxVBLib.CONST_DDSURFACEDESCFLAGS.DDSD_HEIGHT
            ck = 39
            ddsd_Mozi2.ddsCaps.lCaps = DxVBLib.CONST_DDSURFACECAPSFLAGS.DDSCAPS_OFFSCREENPLAIN
            ck = 40
            ddsd_Mozi2.lWidth = 260
            ck = 41
            ddsd_Mozi2.lHeight = 300
            ck = 42
            Mozi2DD = objDD.CreateSurfaceFromFile(".\graphics\mozi2.bmp", ddsd_Mozi2)
            ck = 43
            '破壊用サーフェス設定
            ddsd_Break.lFlags = DxVBLib.CONST_DDSURFACEDESCFLAGS.DDSD_CAPS _
                           Or DxVBLib.CONST_DDSURFACEDESCFLAGS.DDSD_WIDTH _
                           Or DxVBLib.CONST_DDSURFACEDESCFLAGS.DDSD_HEIGHT
            ck = 44
            ddsd_Break.ddsCaps.lCaps = DxVBLib.CONST_DDSURFACECAPSFLAGS.DDSCAPS_OFFSCREENPLAIN
            ck = 45
            ' Rows 0 and 480 are the two pause screens chosen by break, rows 960 to 1440 the
            ' game-over screen.
            ddsd_Break.lWidth = 640
            ck = 46
            ddsd_Break.lHeight = 1440
            ck = 47
            BreakDD = objDD.CreateSurfaceFromFile(".\graphics\break.bmp", ddsd_Break)
            ck = 48
            'ゲームオーバーリザルト設定
            ddsd_Result.lFlags = DxVBLib.CONST_DDSURFACEDESCFLAGS.DDSD_CAPS _
                           Or DxVBLib.CONST_DDSURFACEDESCFLAGS.DDSD_WIDTH _
                           Or DxVBLib.CONST_DDSURFACEDESCFLAGS.DDSD_HEIGHT
            ck = 49
            ddsd_Result.ddsCaps.lCaps = DxVBLib.CONST_DDSURFACECAPSFLAGS.DDSCAPS_OFFSCREENPLAIN
            ck = 50
            ' Rows 0 to 180 hold the result panel and 180 to 260 the name-entry panel.
            ddsd_Result.lWidth = 320
            ck = 51
            ddsd_Result.lHeight = 260
            ck = 52
            ResultDD = objDD.CreateSurfaceFromFile(".\graphics\result.bmp", ddsd_Result)
            ck = 53
            '色キ-
            Dim ddkey As DxVBLib.DDCOLORKEY
            ck = 54
            ddkey.low = 0
            ck = 55
            ddkey.high = 0
            ck = 56
            ' The same color key goes on the three sprite sheets drawn with KEYED_BLTFAST, so
            ' pixels of that color are left out when they are drawn.
            ChipDD.SetColorKey(DxVBLib.CONST_DDCKEYFLAGS.DDCKEY_SRCBLT, ddkey)
            ck = 57
            Mozi2DD.SetColorKey(DxVBLib.CONST_DDCKEYFLAGS.DDCKEY_SRCBLT, ddkey)
            ck = 58
            MoziDD.SetColorKey(DxVBLib.CONST_DDCKEYFLAGS.DDCKEY_SRCBLT, ddkey)
            ck = 59
            '機動系フラグ設定
            RecDD.SetFontTransparency(True)
            ck = 60
            SecDD.SetForeColor(System.Drawing.ColorTranslator.ToOle(System.Drawing.Color.White))
            RecDD.SetForeColor(System.Drawing.ColorTranslator.ToOle(System.Drawing.Color.Black))
            ck = 61
            RecDD.setDrawWidth(640)
            SecDD.setDrawWidth(640)
            '音関連
            ck = 62
            ' Default sound device; normal cooperative level shares it with other programs.
            DS = objDX.DirectSoundCreate("")
            ck = 63
            DS.SetCooperativeLevel(Me.Handle.ToInt32, DxVBLib.CONST_DSSCLFLAGS.DSSCL_NORMAL)
            ck = 64
            ' Static buffers hold each whole sound; the index order is the one listed at
            ' DS_Buffer.
            bufDesc1.lFlags = DxVBLib.CONST_DSBCAPSFLAGS.DSBCAPS_STATIC

            ck = 65
            DS_Buffer(0) = DS.CreateSoundBufferFromFile(".\sound\logo.wav", bufDesc1, wavFmt1)

            ck = 66
            bufDesc2.lFlags = DxVBLib.CONST_DSBCAPSFLAGS.DSBCAPS_STATIC
            ck = 67
            DS_Buffer(1) = DS.CreateSoundBufferFromFile(".\sound\kaiten.wav", bufDesc2, wavFmt2)
            ck = 68
            bufDesc3.lFlags = DxVBLib.CONST_DSBCAPSFLAGS.DSBCAPS_STATIC
            ck = 69
            DS_Buffer(2) = DS.CreateSoundBufferFromFile(".\sound\els.wav", bufDesc3, wavFmt3)
            ck = 70
            bufDesc4.lFlags = DxVBLib.CONST_DSBCAPSFLAGS.DSBCAPS_STATIC
            ck = 71
            DS_Buffer(3) = DS.CreateSoundBufferFromFile(".\sound\end.wav", bufDesc4, wavFmt4)
            bufDesc5.lFlags = DxVBLib.CONST_DSBCAPSFLAGS.DSBCAPS_STATIC
            DS_Buffer(4) = DS.CreateSoundBufferFromFile(".\sound\title.wav", bufDesc5, wavFmt5)
            bufDesc6.lFlags = DxVBLib.CONST_DSBCAPSFLAGS.DSBCAPS_STATIC
            DS_Buffer(5) = DS.CreateSoundBufferFromFile(".\sound\main.wav", bufDesc6, wavFmt6)
            ck = 86
            bInit = True
            '----------------------------------------------------------------
        Catch
            EndProgram()
            Application.Exit()
        End Try
    End Sub

    ''' <summary>
    ''' Estimates the refresh rate by flipping with DDFLIP_WAIT for about 1.2 s and counting frames
    ''' per second. On the first pass tc(0) is still 0, so the window restarts at once and a full
    ''' one-second count completes within the 1.2 s. A rate from 52 to 64 selects Flip pacing; 75
    ''' Hz, for example, selects the 16 ms FPSWait pacing.
    ''' </summary>
    Public Sub ref_check()
        Dim r As Integer
        r = timeGetTime
        Do
            fps(0) += 1
            wait(1) = timeGetTime
            If wait(1) - tc(0) > 999 Then
                fps(1) = fps(0)
                fps(0) = 0
                tc(0) = wait(1)
            End If
            SecDD.SetForeColor(System.Drawing.ColorTranslator.ToOle(System.Drawing.Color.Black))
            SecDD.DrawLine(320, 0, 320, 480)
            SecDD.SetForeColor(System.Drawing.ColorTranslator.ToOle(System.Drawing.Color.White))
            SecDD.DrawText(20, 460, "システムチェック中．．．", 0)
            PrimDD.Flip(Nothing, DxVBLib.CONST_DDFLIPFLAGS.DDFLIP_WAIT)
            Application.DoEvents()
        Loop While timeGetTime - r <= 1200

        If fps(1) >= 52 And fps(1) <= 64 Then
            flipfg = 1
        Else
            flipfg = 0
        End If

        SecDD.SetForeColor(System.Drawing.ColorTranslator.ToOle(System.Drawing.Color.Black))
    End Sub

    ''' <summary>
    ''' Draws one frame into SecDD for the current screen. On the board it lays the background, then
    ''' the balls by phase: static when ClickMouse is 0, shrinking when delfg is 1, falling when 2,
    ''' otherwise rotating; then the time bar, numbers, cursor frame, and any ready or game-over
    ''' overlay.
    ''' </summary>
    Public Sub blt()
        ' bInit is False between EndProgram and a completed init2, when the surfaces cannot be
        ' used.
        If bInit = False Then Exit Sub

        Dim r1, r2 As DxVBLib.RECT
        If playfg = 4 Then
            OP_blt()
        ElseIf playfg = 5 Then
            Ranking_blt()
        ElseIf playfg <> 2 Then
            r1.Right = 640
            r1.Bottom = 480
            SecDD.BltFast(0, 0, BackDD, r1, DxVBLib.CONST_DDBLTFASTFLAGS.DDBLTFAST_WAIT)
            r2.Bottom = 48

            If ClickMouse = 0 Then
                Dim i, j As Integer
                For j = 0 To 7
                    r1.Top = j * 48 + 35
                    r1.Bottom = r1.Top + 47
                    For i = 0 To 7
                        r1.Left = i * 48 + 37
                        r1.Right = r1.Left + 48
                        ' Cell (i, j) is drawn at (i * 48 + 37, j * 48 + 35) from its color's
                        ' tile.
                        r2.Left = haiti(i, j) * 48
                        r2.Right = r2.Left + 48
                        SecDD.BltFast(r1.Left, r1.Top, ChipDD, r2, KEYED_BLTFAST)
                    Next
                Next
            ElseIf delfg = 1 Then
                Small_blt()
            ElseIf delfg = 2 Then
                ochi_blt()
            Else
                kaiten_blt()
            End If
            Timebar_blt()
            mozi_blt()
            waku_blt()
            If idofg = 1 Or idofg = 2 Then ready_blt()
            If playfg = 3 Then GameOver_blt()
        Else
            Break_blt()
        End If
    End Sub

    ''' <summary>
    ''' Title screen. While Count climbs by 8 from 0 to 1024, 128 frames, it shows the logo composed
    ''' on RecDD, starting the logo sound on the first frame and the title music on the last; after
    ''' that Count is pinned at 1032 and the menu is drawn with arrows beside the button under the
    ''' mouse. A failure shows the step in ck2 and stops LoopBlt.
    ''' </summary>
    Public Sub OP_blt()
        Dim r, r1, r2 As DxVBLib.RECT
        Try
            ck2 = 1

            ck2 = 2
            Count += 8
            If Count <= 1024 Then
                ck2 = 3
                RecDD.DrawLine(320, 0, 320, 480)
                ck2 = 4
                r2.Top = 200
                ck2 = 5
                r2.Bottom = 300
                ck2 = 6
                r2.Right = 200
                ck2 = 7
                r.Top = 190
                ck2 = 8
                r.Left = 220
                ck2 = 9
                ' Logo from Mozi2DD rows 200 to 300, 200 wide, placed at (220, 190).
                RecDD.BltFast(r.Left, r.Top, Mozi2DD, r2, DxVBLib.CONST_DDBLTFASTFLAGS.DDBLTFAST_WAIT)
                ck2 = 10
                r2.Top = 0
                r2.Left = 0
                r2.Bottom = 480
                r2.Right = 640
                ck2 = 11
                SecDD.BltFast(0, 0, RecDD, r2, DxVBLib.CONST_DDBLTFASTFLAGS.DDBLTFAST_WAIT)
                ck2 = 12
                If Count = 8 Then
                    ck2 = 13
                    DS_Buffer(0).Play(DxVBLib.CONST_DSBPLAYFLAGS.DSBPLAY_DEFAULT)
                End If
                ck2 = 14
                If Count = 1024 Then
                    DS_Buffer(4).SetCurrentPosition(0)
                    DS_Buffer(4).Play(DxVBLib.CONST_DSBPLAYFLAGS.DSBPLAY_LOOPING)
                    Exit Sub
                End If
            ElseIf Count > 1024 Then
                ck2 = 15
                ' Pinned so the Count > 1024 test in Table_Click stays true while the counter
                ' stops growing.
                Count = 1032
                ck2 = 16
                r1.Top = 480
                ck2 = 17
                r1.Right = 640
                ck2 = 18
                r1.Bottom = 960
                ck2 = 19
                SecDD.BltFast(0, 0, BackDD, r1, DxVBLib.CONST_DDBLTFASTFLAGS.DDBLTFAST_WAIT)
                ck2 = 20
                ' Source of the arrow tile, ChipDD x 431 to 479.
                r2.Left = 431
                ck2 = 21
                r2.Right = 479
                ck2 = 22
                r2.Bottom = 48
                ck2 = 25

                If Pos_X > 256 And Pos_X < 381 And Pos_Y > 234 And Pos_Y < 282 Then
                    ck2 = 26
                    r1.Left = 208
                    r1.Top = 234
                    ck2 = 27
                    r.Left = 381
                    r.Top = 234
                    ck2 = 28
                    SecDD.BltFast(r1.Left, r1.Top, ChipDD, r2, KEYED_BLTFAST)
                    ck2 = 29
                    SecDD.BltFast(r.Left, r.Top, ChipDD, r2, KEYED_BLTFAST)
                    ck2 = 30
                ElseIf Pos_X > 240 And Pos_X < 396 And Pos_Y > 298 And Pos_Y < 348 Then
                    ck2 = 31
                    r1.Left = 192
                    r1.Top = 298
                    ck2 = 32
                    r.Left = 396
                    r.Top = 298
                    ck2 = 33
                    SecDD.BltFast(r1.Left, r1.Top, ChipDD, r2, KEYED_BLTFAST)
                    ck2 = 34
                    SecDD.BltFast(r.Left, r.Top, ChipDD, r2, KEYED_BLTFAST)
                    ck2 = 35
                ElseIf Pos_X > 271 And Pos_X < 362 And Pos_Y > 362 And Pos_Y < 412 Then
                    ck2 = 36
                    r1.Left = 224
                    r1.Top = 362
                    ck2 = 37
                    r.Left = 362
                    r.Top = 362
                    ck2 = 38
                    SecDD.BltFast(r1.Left, r1.Top, ChipDD, r2, KEYED_BLTFAST)
                    ck2 = 39
                    SecDD.BltFast(r.Left, r.Top, ChipDD, r2, KEYED_BLTFAST)
                End If
            End If

        Catch
            dxfg = 1
            MsgBox("Error No = ck2 / " & ck2)
        End Try


    End Sub

    ''' <summary>
    ''' Draws ranking rows down to the first empty score, one every 30 pixels from y 108: rank,
    ''' score padded to 8 characters, level and best chain padded to 2, then the name. Example:
    ''' score "1234" gets 4 leading spaces from ck 0 to 3.
    ''' </summary>
    Public Sub Ranking_blt()
        Dim i As Integer
        Dim ms_str As String
        Dim ms_width As Integer
        Dim ck As Integer
        Dim r As DxVBLib.RECT

        '-------------------------------------------------------------------------
        '背景描画
        r.Top = 960
        r.Right = 640
        r.Bottom = 1440
        SecDD.BltFast(0, 0, BackDD, r, DxVBLib.CONST_DDBLTFASTFLAGS.DDBLTFAST_WAIT)
        '-------------------------------------------------------------------------
        For i = 0 To 9
            If hiscore(i, 0) = "" Then
                Exit For
            Else

                SecDD.DrawText(77, (i * 30) + 108, CStr(i + 1), 0)
                ms_str = ""
                ms_width = hiscore(i, 0).Length
                For ck = 0 To 7 - ms_width
                    ms_str &= " "
                Next
                SecDD.DrawText(142, (i * 30) + 108, ms_str & hiscore(i, 0), 0)

                ms_str = ""
                ms_width = hiscore(i, 2).Length
                If ms_width = 1 Then ms_str = " "
                SecDD.DrawText(254, (i * 30) + 108, ms_str & hiscore(i, 2), 0)

                ms_str = ""
                ms_width = hiscore(i, 3).Length
                If ms_width = 1 Then ms_str = " "
                SecDD.DrawText(340, (i * 30) + 108, ms_str & hiscore(i, 3), 0)

                SecDD.DrawText(432, (i * 30) + 108, hiscore(i, 1), 0)

            End If
        Next

    End Sub

    ''' <summary>
    ''' Animates a rotation over 6 frames, moving the four balls of the block 8 pixels per frame. A
    ''' left click (ClickMouse 1) turns the block counterclockwise on screen: top-left down,
    ''' bottom-left right, bottom-right up, top-right left; a right click turns it clockwise. At 48
    ''' pixels haiti takes the rotated board and Check decides what follows.
    ''' </summary>
    Public Sub kaiten_blt()
        Dim i, j As Integer
        Dim r, r2 As DxVBLib.RECT
        r2.Bottom = 48
        Count += 1
        Select Case ClickMouse
            Case 1
                For j = 0 To 7
                    For i = 0 To 7
                        r.Top = j * 48 + 35
                        If i = kaiten(0) And j = kaiten(1) Then
                            r.Left = i * 48 + 37
                            r.Top = r.Top + ScrollStep * Count
                        ElseIf i = kaiten(0) + 1 And j = kaiten(1) Then
                            r.Left = i * 48 + 37 - ScrollStep * Count
                        ElseIf i = kaiten(0) And j = kaiten(1) + 1 Then
                            r.Left = i * 48 + 37 + ScrollStep * Count
                        ElseIf i = kaiten(0) + 1 And j = kaiten(1) + 1 Then
                            r.Left = i * 48 + 37
                            r.Top = r.Top - ScrollStep * Count
                        Else
                            r.Left = i * 48 + 37
                        End If
                        r2.Left = haiti(i, j) * 48
                        r2.Right = r2.Left + 48
                        SecDD.BltFast(r.Left, r.Top, ChipDD, r2, KEYED_BLTFAST)
                    Next
                Next
                ' d_haiti starts as a copy so untouched cells keep their colors; each block cell
                ' then receives the ball that moved into it.
                If ScrollStep * Count = 48 Then
                    d_haiti = CType(haiti.Clone, Integer(,))
                    d_haiti(kaiten(0), kaiten(1)) = haiti(kaiten(0) + 1, kaiten(1))
                    d_haiti(kaiten(0), kaiten(1) + 1) = haiti(kaiten(0), kaiten(1))
                    d_haiti(kaiten(0) + 1, kaiten(1) + 1) = haiti(kaiten(0), kaiten(1) + 1)
                    d_haiti(kaiten(0) + 1, kaiten(1)) = haiti(kaiten(0) + 1, kaiten(1) + 1)
                End If
            Case 2
                For j = 0 To 7
                    For i = 0 To 7
                        r.Top = j * 48 + 35
                        If i = kaiten(0) And j = kaiten(1) Then
                            r.Left = i * 48 + 37 + ScrollStep * Count
                        ElseIf i = kaiten(0) + 1 And j = kaiten(1) Then
                            r.Left = i * 48 + 37
                            r.Top = r.Top + ScrollStep * Count
                        ElseIf i = kaiten(0) And j = kaiten(1) + 1 Then
                            r.Left = i * 48 + 37
                            r.Top = r.Top - ScrollStep * Count
                        ElseIf i = kaiten(0) + 1 And j = kaiten(1) + 1 Then
                            r.Left = i * 48 + 37 - ScrollStep * Count
                        Else
                            r.Left = i * 48 + 37
                        End If
                        r2.Left = haiti(i, j) * 48
                        r2.Right = r2.Left + 48
                        SecDD.BltFast(r.Left, r.Top, ChipDD, r2, KEYED_BLTFAST)
                    Next
                Next
                If ScrollStep * Count = 48 Then
                    d_haiti = CType(haiti.Clone, Integer(,))
                    d_haiti(kaiten(0) + 1, kaiten(1) + 1) = haiti(kaiten(0) + 1, kaiten(1))
                    d_haiti(kaiten(0) + 1, kaiten(1)) = haiti(kaiten(0), kaiten(1))
                    d_haiti(kaiten(0), kaiten(1)) = haiti(kaiten(0), kaiten(1) + 1)
                    d_haiti(kaiten(0), kaiten(1) + 1) = haiti(kaiten(0) + 1, kaiten(1) + 1)
                End If
        End Select

        ' Count returns to 0 for the next animation, which Check may start at once.
        If ScrollStep * Count = 48 Then
            haiti = CType(d_haiti.Clone, Integer(,))
            Count = 0
            Check()
        End If
    End Sub

    ''' <summary>
    ''' Removal animation over 24 frames: each marked ball is stretched into a square 1 pixel
    ''' smaller on every side per frame, 47 - 2 * Count wide, and the rest are drawn normally. At
    ''' frame 24 the removal is scored and the fall begins.
    ''' </summary>
    Public Sub Small_blt()
        Dim i, j As Integer
        Dim r, r2 As DxVBLib.RECT
        r2.Bottom = 48
        Count += 1
        For j = 0 To 7
            For i = 0 To 7
                If els(i, j) = 1 Then
                    r.Top = j * 48 + 35 + (1 * Count)
                    r.Bottom = r.Top + 47 - (2 * Count)
                    r.Left = i * 48 + 37 + (1 * Count)
                    r.Right = r.Left + 47 - (2 * Count)

                    r2.Left = haiti(i, j) * 48
                    r2.Right = r2.Left + 48
                    ' Blt is used here because BltFast cannot scale the source into a smaller
                    ' rectangle.
                    SecDD.Blt(r, ChipDD, r2, DxVBLib.CONST_DDBLTFLAGS.DDBLT_KEYSRC Or DxVBLib.CONST_DDBLTFLAGS.DDBLT_WAIT)
                Else
                    r.Top = j * 48 + 35
                    r.Left = i * 48 + 37
                    r2.Left = haiti(i, j) * 48
                    r2.Right = r2.Left + 48
                    SecDD.BltFast(r.Left, r.Top, ChipDD, r2, KEYED_BLTFAST)
                End If
            Next
        Next


        If Count = 1 Then
            DS_Buffer(2).Play(DxVBLib.CONST_DSBPLAYFLAGS.DSBPLAY_DEFAULT)
        End If
        If Count = 24 Then

            Up()

            Count = 0
            delfg = 2
        End If

    End Sub
    ''' <summary>
    ''' Falling animation. Every moving ball is offset ScrollStep * Count pixels, so all move
    ''' together; every 48 pixels a ball's count drops by one, and at 0 it is written into haiti at
    ''' its landing row. Reserve balls enter from the top edge and land the same way. When a frame
    ''' moves nothing, d_haiti becomes the board, marks and counts are cleared, a new reserve is
    ''' dealt, and Check may continue the chain.
    ''' </summary>
    Public Sub ochi_blt()
        Dim i, j, k As Integer
        Dim r, r2 As DxVBLib.RECT
        Dim bo As Integer
        Count += 1
        r2.Bottom = 48
        r2.Top = 0

        For j = 7 To 0 Step -1
            For i = 7 To 0 Step -1

                r.Left = i * 48 + 37
                r2.Left = haiti(i, j) * 48
                r2.Right = r2.Left + 48

                ' Example: BallMove 2 at row 1 reaches 48 pixels at frame 6, count 1, and 96
                ' pixels at frame 12, landing at row 1 + 96 \ 48 = 3.
                If BallMove(i, j) <> 0 Then
                    r.Top = j * 48 + 35 + (ScrollStep * Count)
                    bo = 1
                    SecDD.BltFast(r.Left, r.Top, ChipDD, r2, KEYED_BLTFAST)
                    If ScrollStep * Count Mod 48 = 0 Then
                        BallMove(i, j) -= 1
                        If BallMove(i, j) = 0 Then
                            ' The landing cell shows the arriving ball from now on and is unmarked
                            ' so the static branch draws it; the vacated source is marked so its
                            ' old image is no longer drawn.
                            haiti(i, j + ScrollStep * Count \ 48) = d_haiti(i, j + ScrollStep * Count \ 48)
                            els(i, j + ScrollStep * Count \ 48) = 0
                            els(i, j) = 1
                        End If
                    End If

                ElseIf els(i, j) = 0 Then
                    r.Top = j * 48 + 35
                    SecDD.BltFast(r.Left, r.Top, ChipDD, r2, KEYED_BLTFAST)

                End If
            Next
        Next


        ' Reserve ball j starts 8 - j rows above board row 0; with the fall so far p = ScrollStep
        ' * Count / 48 rows, it is crossing the top edge while p + j lies in (7, 8] and is fully
        ' on the board once p + j passes 8.
        For j = 7 To 0 Step -1
            For i = 7 To 0 Step -1

                r.Left = i * 48 + 37
                r2.Left = FollBall(i, j) * 48
                r2.Right = r2.Left + 48

                ' Crossing the edge, only the lower shift pixels of the tile show, at y 35.
                ' Example: j = 7 at Count 3 is 24 pixels, p + j = 7.5, so the lower half of the
                ' ball is drawn.
                If FollMove(i, j) <> 0 AndAlso ScrollStep * Count / 48 + j > 7 AndAlso ScrollStep * Count / 48 + j <= 8 Then

                    bo = 1
                    Dim shift As Integer
                    If ScrollStep * Count > 48 Then
                        shift = ScrollStep * Count Mod 48
                        If shift = 0 Then shift = 48

                    Else
                        shift = ScrollStep * Count
                    End If
                    r2.Top = 48 - shift
                    r2.Bottom = 48
                    r.Top = 35

                    SecDD.BltFast(r.Left, r.Top, ChipDD, r2, KEYED_BLTFAST)

                    ' At each full row exactly one reserve ball is in this edge branch, and it
                    ' also counts down the still hidden reserve balls above it, which no branch
                    ' draws; so every reserve ball counts down once per row and all reach 0 after
                    ' FollMove rows. Example with FollMove 3: reserve rows 7, 6 and 5 land at
                    ' board rows 2, 1 and 0.
                    If ScrollStep * Count Mod 48 = 0 Then
                        FollMove(i, j) -= 1
                        For k = j - 1 To 0 Step -1
                            If FollMove(i, k) <> 0 Then
                                FollMove(i, k) -= 1
                            End If
                        Next
                        If FollMove(i, j) = 0 Then
                            haiti(i, ScrollStep * Count \ 48 + j - 8) = FollBall(i, j)
                            els(i, ScrollStep * Count \ 48 + j - 8) = 0
                        End If

                    End If

                ElseIf FollMove(i, j) <> 0 AndAlso (ScrollStep * Count) / 48 + j > 8 Then
                    bo = 1
                    r2.Top = 0
                    r2.Bottom = 48
                    r.Top = (ScrollStep * Count) - ((8 - j) * 48) + 35
                    If ScrollStep * Count Mod 48 = 0 Then
                        FollMove(i, j) -= 1
                        If FollMove(i, j) = 0 Then
                            haiti(i, (ScrollStep * Count) \ 48 + j - 8) = FollBall(i, j)
                            els(i, (ScrollStep * Count) \ 48 + j - 8) = 0
                        End If
                    End If
                    SecDD.BltFast(r.Left, r.Top, ChipDD, r2, KEYED_BLTFAST)
                End If
            Next
        Next

        ' bo stays 0 only when no board or reserve ball was drawn moving this frame, which means
        ' the fall is over.
        If bo = 0 Then
            haiti = CType(d_haiti.Clone, Integer(,))
            Array.Clear(els, 0, els.Length)
            Array.Clear(BallMove, 0, BallMove.Length)
            Array.Clear(FollMove, 0, FollMove.Length)

            Count = 0
            FollBall_Set()
            Check()
        End If

    End Sub

    ''' <summary>
    ''' Grows the bar 1 pixel per frame while growth is pending and it is below 400; a full 400
    ''' drops the rest and, when no removal is running, raises Level, sets the bar to 3 and queues
    ''' Def_Count growth, so it refills to 153 over the next frames. The drawn width equals T_Count.
    ''' </summary>
    Public Sub Timebar_blt()
        Dim r, r1 As DxVBLib.RECT
        r.Left = 34
        r.Top = 441
        r1.Right = 400
        r1.Bottom = 14

        If T_up_Count <> 0 And T_Count <> 400 Then
            Threading.Interlocked.Increment(T_Count)
            T_up_Count -= 1
        ElseIf T_Count = 400 Then
            T_up_Count = 0
            ' During a removal ProTimer is stopped, so the bar holds at 400 and the level rises
            ' once delfg is back to 0.
            If delfg = 0 Then
                T_up_Count = Def_Count
                T_Count = 3
                Level += 1
            End If
        End If
        r1.Right = T_Count
        SecDD.BltFast(r.Left, r.Top, TimebarDD, r1, DxVBLib.CONST_DDBLTFASTFLAGS.DDBLTFAST_WAIT)
    End Sub

    ''' <summary>
    ''' Draws score, level, shown chain and bombs from the digit sheet: digit d comes from x = d *
    ''' 16, 15 wide and 32 tall, and digits sit 16 pixels apart from x 475. Example: score 305 puts
    ''' source x 48, 0 and 80 at x 475, 491 and 507.
    ''' </summary>
    Public Sub mozi_blt()
        Dim i, j As Integer
        Dim r, r2 As DxVBLib.RECT
        'スコア

        j = CStr(score).Length
        For i = 1 To j
            r.Left = 460 + (i * 16 - 1)
            r.Top = 70
            r2.Left = CInt(CStr(score).Substring(i - 1, 1)) * 16

            r2.Right = r2.Left + 15
            r2.Bottom = 32
            SecDD.BltFast(r.Left, r.Top, MoziDD, r2, KEYED_BLTFAST)
        Next

        'レベル
        j = CStr(Level).Length
        For i = 1 To j
            r.Left = 460 + (i * 16 - 1)
            r.Top = 153
            r2.Left = CInt(CStr(Level).Substring(i - 1, 1)) * 16

            r2.Right = r2.Left + 15
            r2.Bottom = 32
            SecDD.BltFast(r.Left, r.Top, MoziDD, r2, KEYED_BLTFAST)
        Next

        '連鎖数		
        j = CStr(d_rensa).Length
        For i = 1 To j
            r.Left = 460 + (i * 16 - 1)
            r.Top = 231
            r2.Left = CInt(CStr(d_rensa).Substring(i - 1, 1)) * 16

            r2.Right = r2.Left + 15
            r2.Bottom = 32
            SecDD.BltFast(r.Left, r.Top, MoziDD, r2, KEYED_BLTFAST)
        Next

        ' Bomb数
        j = CStr(Bomb).Length
        For i = 1 To j
            r.Left = 460 + (i * 16 - 1)
            r.Top = 309
            r2.Left = CInt(CStr(Bomb).Substring(i - 1, 1)) * 16

            r2.Right = r2.Left + 15
            r2.Bottom = 32
            SecDD.BltFast(r.Left, r.Top, MoziDD, r2, KEYED_BLTFAST)
        Next
    End Sub

    ''' <summary>
    ''' Draws the four corner tiles of the cursor frame around the 2x2 block under the mouse, with
    ''' the same cell bounds and clamping to 6 as Table_Click, so the frame marks exactly the block
    ''' a click would rotate.
    ''' </summary>
    Public Sub waku_blt()
        If Pos_X < 37 Or Pos_X > 419 Then Exit Sub
        If Pos_Y < 35 Or Pos_Y > 417 Then Exit Sub

        Dim r As DxVBLib.RECT
        Dim pX, pY As Integer

        pX = (Pos_X - 37) \ 48
        pY = (Pos_Y - 35) \ 48

        If pX = 7 Then pX = 6
        If pY = 7 Then pY = 6

        r.Left = 816
        r.Right = 864
        r.Bottom = 48
        SecDD.BltFast((pX * 48) + 37, (pY * 48) + 35, ChipDD, r, KEYED_BLTFAST)
        r.Left = 912
        r.Right = 960
        SecDD.BltFast((pX * 48) + 37, ((pY + 1) * 48) + 35, ChipDD, r, KEYED_BLTFAST)
        r.Left = 864
        r.Right = 912
        SecDD.BltFast(((pX + 1) * 48) + 37, (pY * 48) + 35, ChipDD, r, KEYED_BLTFAST)
        r.Left = 960
        r.Right = 1008
        SecDD.BltFast(((pX + 1) * 48) + 37, ((pY + 1) * 48) + 35, ChipDD, r, KEYED_BLTFAST)
    End Sub

    ''' <summary>
    ''' Ready animation, 8 pixels per frame. Phase 1 slides the first text panel (Mozi2DD rows 0 to
    ''' 100, 260 wide) in from the right at x = 640 - Count, showing only its first Count columns
    ''' while entering and cutting its left part from Count 640 to 900. Phase 2 holds the second
    ''' panel at (190, 190) for about 38 frames, then play starts with the main music from the
    ''' beginning and both timers.
    ''' </summary>
    Public Sub ready_blt()

        Count += 8

        Dim r1, r2 As DxVBLib.RECT
        Select Case idofg
            Case 1
                r2.Right = 260
                r2.Bottom = 100
                r1.Top = 190
                r1.Left = 640 - Count
                If Count < 260 Then
                    r2.Right = Count
                ElseIf Count > 640 AndAlso Count < 900 Then
                    r1.Left = 0
                    r2.Left = Count - 640
                ElseIf Count >= 900 Then
                    idofg = 2
                    Count = 0
                End If

            Case 2
                r2.Top = 100
                r2.Bottom = 200
                r2.Right = 260
                r1.Top = 190
                r1.Left = 190
                If Count > 300 Then
                    idofg = 0
                    Count = 0
                    playfg = 0
                    DS_Buffer(5).SetCurrentPosition(0)
                    DS_Buffer(5).Play(DxVBLib.CONST_DSBPLAYFLAGS.DSBPLAY_LOOPING)
                    ProTimer2.Start()
                    ProTimer.Start()
                End If
        End Select
        SecDD.BltFast(r1.Left, r1.Top, Mozi2DD, r2, KEYED_BLTFAST)
    End Sub

    ''' <summary>
    ''' Pause screen: break 0 or 1 selects the upper or middle third of BreakDD.
    ''' </summary>
    Public Sub Break_blt()
        Dim r1 As DxVBLib.RECT

        r1.Top = break * 480
        r1.Right = 640
        r1.Bottom = r1.Top + 480

        SecDD.BltFast(0, 0, BreakDD, r1, DxVBLib.CONST_DDBLTFASTFLAGS.DDBLTFAST_WAIT)

    End Sub

    ''' <summary>
    ''' Game-over sequence driven by count2, 8 per frame. The bottom third of BreakDD slides down
    ''' from the top over the first 480; the result panel then rises from the bottom to y 150 with
    ''' its numbers, stays, and from 3390 slides down and shrinks. At 3720 a ranked game shows the
    ''' name panel and starts the cursor blink, while an unranked game goes straight to the title
    ''' menu.
    ''' </summary>
    Public Sub GameOver_blt()
        DS_Buffer(5).Stop()
        count2 += 8
        '破砕		
        Dim r1, r2 As DxVBLib.RECT
        r2.Top = 1440 - count2
        r2.Right = 640
        r2.Bottom = 1440
        If count2 > 480 Then
            r2.Top = 960
        End If
        SecDD.BltFast(0, 0, BreakDD, r2, DxVBLib.CONST_DDBLTFASTFLAGS.DDBLTFAST_WAIT)

        If count2 = 472 Then
            DS_Buffer(3).Play(DxVBLib.CONST_DSBPLAYFLAGS.DSBPLAY_DEFAULT)
        End If

        ' Panel height is count2 - 480 up to 180 and its top 960 - count2 down to 150. Example: at
        ' 488 an 8-row strip sits at y 472; from 810 on the top stays at 150.
        If count2 > 480 AndAlso count2 < 3390 Then
            r2.Top = 0
            r2.Bottom = count2 - 480
            r2.Right = 320

            If r2.Bottom > 180 Then r2.Bottom = 180
            r1.Top = 960 - count2
            r1.Left = 160
            If r1.Top < 150 Then r1.Top = 150
            SecDD.BltFast(r1.Left, r1.Top, ResultDD, r2, DxVBLib.CONST_DDBLTFASTFLAGS.DDBLTFAST_WAIT)
            Res_blt(r1.Top)
        ElseIf count2 > 3390 AndAlso count2 < 3720 Then
            r2.Top = 0
            r2.Bottom = 3720 - count2
            r2.Right = 320

            If r2.Bottom > 180 Then r2.Bottom = 180
            r1.Top = count2 - 3240
            r1.Left = 160
            SecDD.BltFast(r1.Left, r1.Top, ResultDD, r2, DxVBLib.CONST_DDBLTFASTFLAGS.DDBLTFAST_WAIT)
            Res_blt(r1.Top)
        End If
        ' Black text so the typed name shows on the entry panel.
        If HS_check <> 10 AndAlso count2 = 3720 Then
            SecDD.SetForeColor(System.Drawing.ColorTranslator.ToOle(System.Drawing.Color.Black))
            ProTimer3.Start()

        End If
        If HS_check <> 10 AndAlso count2 > 3720 Then
            r2.Top = 180
            r2.Bottom = 260
            r2.Right = 320
            r1.Top = 200
            r1.Left = 160
            SecDD.BltFast(r1.Left, r1.Top, ResultDD, r2, DxVBLib.CONST_DDBLTFASTFLAGS.DDBLTFAST_WAIT)
            SecDD.DrawText(258, 245, KeyBuf, 0)
        ElseIf HS_check = 10 AndAlso count2 > 3720 Then
            Count = 1024
            playfg = 4
            DS_Buffer(4).SetCurrentPosition(0)
            DS_Buffer(4).Play(DxVBLib.CONST_DSBPLAYFLAGS.DSBPLAY_LOOPING)
        End If
    End Sub

    Public Sub Res_blt(ByVal r1top As Integer)
        Dim i, j As Integer
        Dim r1 As DxVBLib.RECT
        r1.Top = r1top
        j = CStr(score).Length
        If r1.Top + 44 < 480 Then
            Dim r2 As DxVBLib.RECT
            For i = 1 To j
                r1.Left = 320 + (i * 16 - 1)
                If i = 1 Then r1.Top += 44
                r2.Left = CInt(CStr(score).Substring(i - 1, 1)) * 16
                r2.Right = r2.Left + 15
                r2.Bottom = 480 - r1.Top
                If r2.Bottom > 32 Then r2.Bottom = 32
                SecDD.BltFast(r1.Left, r1.Top, MoziDD, r2, KEYED_BLTFAST)
            Next
        End If

        j = CStr(Level).Length

        If r1.Top + 32 < 480 Then
            Dim r2 As DxVBLib.RECT
            For i = 1 To j
                r1.Left = 320 + (i * 16 - 1)
                If i = 1 Then r1.Top += 32
                r2.Left = CInt(CStr(Level).Substring(i - 1, 1)) * 16
                r2.Right = r2.Left + 15
                r2.Bottom = 480 - r1.Top
                If r2.Bottom > 32 Then r2.Bottom = 32
                SecDD.BltFast(r1.Left, r1.Top, MoziDD, r2, KEYED_BLTFAST)
            Next
        End If

        j = CStr(Max_rensa).Length

        If r1.Top + 32 < 480 Then
            Dim r2 As DxVBLib.RECT
            For i = 1 To j
                r1.Left = 320 + (i * 16 - 1)
                If i = 1 Then r1.Top += 32
                r2.Left = CInt(CStr(Max_rensa).Substring(i - 1, 1)) * 16
                r2.Right = r2.Left + 15
                r2.Bottom = 480 - r1.Top
                If r2.Bottom > 32 Then r2.Bottom = 32
                SecDD.BltFast(r1.Left, r1.Top, MoziDD, r2, KEYED_BLTFAST)
            Next
        End If

        If r1.Top + 32 < 480 AndAlso HS_check <> 10 Then
            j = CStr(HS_check + 1).Length
            Dim r2 As DxVBLib.RECT
            For i = 1 To j
                r1.Left = 320 + (i * 16 - 1)
                If i = 1 Then r1.Top += 32
                r2.Left = CInt(CStr(HS_check + 1).Substring(i - 1, 1)) * 16
                r2.Right = r2.Left + 15
                r2.Bottom = 480 - r1.Top
                If r2.Bottom > 32 Then r2.Bottom = 32
                SecDD.BltFast(r1.Left, r1.Top, MoziDD, r2, KEYED_BLTFAST)
            Next
        End If

    End Sub
End Class
