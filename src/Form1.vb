' Runs a grid-based treasure-digging game in one WinForms form. Clicking sand squares spends brush
' strokes, reveals cells and scores hidden treasures, and uncovering every treasure moves the
' player through five levels with larger, denser grids. InitializeGame builds each board from
' currentLevel and the difficulty box. It fills the treasures and revealed arrays, which
' pnlSandbox_Paint draws and pnlSandbox_MouseClick updates. The constructor's order matters:
' LoadProgress restores level and score from a JSON file, SetupUI creates the controls that
' InitializeGame writes to, and LoadResources fills the treasure table before any board is placed.
' Level and score are written back at each level end or on demand, while the dig log stays in
' memory until Save Log writes it to a text file.
Imports System.Media
Imports System.IO
Imports System.Text.Json

Public Class Form1

    ''' <summary>
    ''' Shape of the JSON save file. A property missing from the file deserializes as 0, which
    ''' LoadProgress then clamps into range.
    ''' </summary>
    Private Class SaveData
        Public Property Level As Integer
        Public Property Score As Integer
    End Class

    ''' <summary>
    ''' One grid cell's contents. As a structure, its default value has Name Nothing, which all the
    ''' game logic treats as empty sand.
    ''' </summary>
    Private Structure TreasureInfo
        Public Name As String
        Public Rarity As String
        Public Points As Integer
        ''' <summary>
        ''' Several treasures share the same resource picture, so the image alone does not tell
        ''' which treasure a cell holds.
        ''' </summary>
        Public Image As Image
    End Structure


    ' ---------------------------------------------------------------------
    '  CONFIG & STATE
    ' ---------------------------------------------------------------------
    Private gridCols As Integer = 10
    ''' <summary>
    ''' The grid size and cellSize start at level-1 values, but InitializeGame recomputes them for
    ''' every board.
    ''' </summary>
    Private gridRows As Integer = 10
    Private cellSize As Integer = 48
    ''' <summary>
    ''' The number of treasures on the current board. InitializeGame sets it from difficulty and
    ''' level, and the click handler uses it as the win threshold.
    ''' </summary>
    Private treasureCount As Integer = 8
    ''' <summary>
    ''' Indexed (column, row). A cell whose Name is Nothing holds no treasure.
    ''' </summary>
    Private treasures As TreasureInfo(,)
    ''' <summary>
    ''' Same bounds as treasures. A cell turns True once it has been brushed, whether or not it held
    ''' anything.
    ''' </summary>
    Private revealed As Boolean(,)
    Private foundCount As Integer = 0
    Private totalScore As Integer = 0
    Private startTime As Date
    ''' <summary>
    ''' Stays False until the first click of a board, so the clock measures from that click rather
    ''' than from when the board was dealt.
    ''' </summary>
    Private running As Boolean = False
    ''' <summary>
    ''' Lines written by Save Log. InitializeGame clears the list for every new board.
    ''' </summary>
    Private digLog As New List(Of String)
    Private soundEnabled As Boolean = True
    ''' <summary>
    ''' Clicks left on the current board. Each newly brushed cell costs one, and any left over
    ''' become the completion bonus.
    ''' </summary>
    Private brushStrokes As Integer = 25
    ' UI elements
    Private lblEnergy As Label
    ''' <summary>
    ''' Points per unused stroke at level completion; for example, 4 strokes left gives 20 bonus
    ''' points.
    ''' </summary>
    Private Const ENERGY_BONUS_MULTIPLIER As Integer = 5
    Private lblTitle As Label
    Private pnlSandbox As Panel
    Private btnNewDig As Button
    Private lblTimer As Label
    Private lblFound As Label
    Private lblScore As Label
    Private cmbDifficulty As ComboBox
    Private lblInstructions As Label
    Private btnSaveLog As Button
    Private btnSoundToggle As Button
    Private gameTimer As Timer

    ' Sounds
    Private sndBrush, sndFound, sndComplete As SoundPlayer

    ' Random treasure possibilities (set up in code)
    Private allTreasures As List(Of TreasureInfo)

    ''' <summary>
    ''' Hints shown on the current board. The count is reset with each board and capped by
    ''' MAX_HINTS.
    ''' </summary>
    Private hintsUsed As Integer = 0
    Private Const MAX_HINTS As Integer = 3

    ''' <summary>
    ''' Starts at 1. LoadProgress keeps it between 1 and MAX_LEVEL.
    ''' </summary>
    Private currentLevel As Integer = 1
    Private Const MAX_LEVEL As Integer = 5
    ''' <summary>
    ''' Each level adds this many columns and rows, so level 1 is 10×10 and level 5 is 18×18.
    ''' </summary>
    Private Const GRID_INCREASE As Integer = 2
    ''' <summary>
    ''' Applied once per level above 1, so level 5 gets 1.2^4 ≈ 2.07 times the base treasure count.
    ''' </summary>
    Private Const TREASURE_INCREASE_FACTOR As Double = 1.2

    ''' <summary>
    ''' The cell outlined in red by a hint, or Nothing when no hint is showing.
    ''' </summary>
    Private highlightCell? As (Integer, Integer)

    ''' <summary>
    ''' Lives in the user's application-data folder and is shared by SaveProgress and LoadProgress.
    ''' </summary>
    Private saveFile As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "DigAdventureSave.json")


    ''' <summary>
    ''' The steps run in this order for a reason. LoadProgress must set currentLevel before SetupUI
    ''' puts it in the title. The controls must exist before InitializeGame writes to them.
    ''' allTreasures must be filled before any treasure is placed.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
        LoadProgress()
        Me.Font = New Font("Segoe UI", 16, FontStyle.Bold)
        SetupUI()
        LoadResources()
        ' keepScore True keeps the score restored from the save file instead of zeroing it.
        InitializeGame(keepScore:=True)
    End Sub

    ' ---------------------------------------------------------------------
    '  RESOURCE LOADING
    ' ---------------------------------------------------------------------

    Private Sub LoadResources()
        ' Every rarity that GetRandomTreasure can roll has at least one entry here. Rare has only
        ' the Amulet, and Legendary has the Crown and the Golden Idol.
        allTreasures = New List(Of TreasureInfo) From {
        New TreasureInfo With {.Name = "Coin", .Rarity = "Common", .Points = 10, .Image = My.Resources.coin},
        New TreasureInfo With {.Name = "Bead", .Rarity = "Common", .Points = 15, .Image = My.Resources.bead},
        New TreasureInfo With {.Name = "Amulet", .Rarity = "Rare", .Points = 40, .Image = My.Resources.trinket},
        New TreasureInfo With {.Name = "Crown", .Rarity = "Legendary", .Points = 100, .Image = My.Resources.trinket},
        New TreasureInfo With {.Name = "Golden Idol", .Rarity = "Legendary", .Points = 120, .Image = My.Resources.coin}
    }

        sndBrush = New SoundPlayer(My.Resources.Brush)
        ' The click handler plays the found and complete sounds only while soundEnabled is True.
        sndFound = New SoundPlayer(My.Resources.found)
        sndComplete = New SoundPlayer(My.Resources.COMPLETE)
    End Sub


    ' ---------------------------------------------------------------------
    '  UI SETUP
    ' ---------------------------------------------------------------------
    Private Sub SetupUI()
        ' Form
        Me.Text = $"🏺 Archaeological Dig Adventure - Level {currentLevel}"
        ' InitializeGame uses ClientSize.Height to fit the grid, so changing this height changes
        ' the cell size on the larger levels.
        Me.ClientSize = New Size(1180, 860)
        ' A fixed border and no maximize box keep ClientSize constant, which the cell-size formula
        ' in InitializeGame depends on.
        Me.FormBorderStyle = FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.StartPosition = FormStartPosition.CenterScreen
        Me.BackColor = Color.AntiqueWhite
        Me.Font = New Font("Segoe UI", 14, FontStyle.Regular)


        ' Title label
        lblTitle = New Label() With {
        .Text = "🏺 Archaeological Dig Adventure!",
        .Font = New Font("Segoe UI", 26, FontStyle.Bold),
        .ForeColor = Color.DarkGoldenrod,
        .BackColor = Color.Bisque,
        .Dock = DockStyle.Top,
        .Height = 80,
        .TextAlign = ContentAlignment.MiddleCenter
    }
        Me.Controls.Add(lblTitle)


        ' TableLayoutPanel: fills rest of form
        Dim tlp As New TableLayoutPanel() With {
        .Dock = DockStyle.Fill,
        .ColumnCount = 2,
        .RowCount = 1
    }
        ' The AutoSize column lets the sandbox column follow the panel as InitializeGame resizes
        ' it per level. The percent column gives the remaining width to the sidebar.
        tlp.ColumnStyles.Add(New ColumnStyle(SizeType.AutoSize))
        tlp.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))
        Me.Controls.Add(tlp)

        ' Sandbox panel
        pnlSandbox = New Panel() With {
      .BackColor = Color.SandyBrown,
      .BorderStyle = BorderStyle.FixedSingle,
      .Margin = New Padding(40, 100, 0, 0),
      .Width = gridCols * cellSize + 4,
      .Height = gridRows * cellSize + 4
  }
        ' InitializeGame's cell-size formula also subtracts the Margin.Top of 100 set above. It
        ' replaces this width and height with the level's grid size right after setup.
        AddHandler pnlSandbox.Paint, AddressOf pnlSandbox_Paint
        AddHandler pnlSandbox.MouseClick, AddressOf pnlSandbox_MouseClick
        tlp.Controls.Add(pnlSandbox)

        ' Right side panel for info/buttons
        Dim pnlRight As New FlowLayoutPanel() With {
      .FlowDirection = FlowDirection.TopDown,
      .Padding = New Padding(80, 85, 0, 0), ' ← effective starting gap under title
      .AutoScroll = True,
      .WrapContents = False,
      .Width = 400,
      .Height = 700
  }
        tlp.Controls.Add(pnlRight)

        ' New Dig button
        btnNewDig = MakeBtn("🪓 New Dig")
        AddHandler btnNewDig.Click, AddressOf btnNewDig_Click
        pnlRight.Controls.Add(btnNewDig)

        ' Difficulty combobox
        cmbDifficulty = New ComboBox() With {.Width = 250, .DropDownStyle = ComboBoxStyle.DropDownList}
        ' Item order matters: InitializeGame maps SelectedIndex 0, 1 and 2 to 15%, 20% and 25% of
        ' the cells.
        cmbDifficulty.Items.AddRange({"Easy (few treasures)", "Medium", "Hard (many treasures)"})
        ' The index is set before the handler is attached, so this does not trigger InitializeGame
        ' during setup.
        cmbDifficulty.SelectedIndex = 1
        AddHandler cmbDifficulty.SelectedIndexChanged, AddressOf cmbDifficulty_SelectedIndexChanged
        pnlRight.Controls.Add(cmbDifficulty)

        ' Timer label
        lblTimer = New Label() With {.AutoSize = True, .Text = "⏱ Time: 00:00",
            .Font = New Font("Segoe UI", 18, FontStyle.Bold)}
        lblTimer.Padding = New Padding(0, 30, 0, 0) ' add a bit of gap before
        pnlRight.Controls.Add(lblTimer)


        ' Found label
        lblFound = New Label() With {.AutoSize = True, .Text = "💎 Found: 0 / 0",
            .Font = New Font("Segoe UI", 18, FontStyle.Bold)}
        pnlRight.Controls.Add(lblFound)

        ' Score label
        lblScore = New Label() With {.AutoSize = True, .Text = "🏆 Score: 0",
            .Font = New Font("Segoe UI", 18, FontStyle.Bold)}
        pnlRight.Controls.Add(lblScore)

        ' InitializeGame replaces this text with the board's actual stroke count.
        lblEnergy = New Label() With {.AutoSize = True, .Text = "🖌️ Strokes: 25",
    .Font = New Font("Segoe UI", 18, FontStyle.Bold), .ForeColor = Color.DarkSlateBlue}
        pnlRight.Controls.Add(lblEnergy)

        ' Instructions
        lblInstructions = New Label() With {.AutoSize = True, .MaximumSize = New Size(260, 300),
        .Text = "Click sand squares to uncover treasures. Rarity = more points!" & vbCrLf & vbCrLf,
        .Font = New Font("Segoe UI", 14)}
        lblInstructions.Padding = New Padding(0, 20, 0, 0) ' adds vertical space after the label
        pnlRight.Controls.Add(lblInstructions)


        ' Sound toggle button
        btnSoundToggle = MakeBtn("🔈 Sound: ON")
        AddHandler btnSoundToggle.Click, AddressOf btnSoundToggle_Click
        pnlRight.Controls.Add(btnSoundToggle)

        ' Save log button
        btnSaveLog = MakeBtn("💾 Save Log")
        AddHandler btnSaveLog.Click, AddressOf btnSaveLog_Click
        pnlRight.Controls.Add(btnSaveLog)

        ' btnHint and btnManualSave are fields declared further down the class. They must be
        ' assigned here because InitializeGame re-enables btnHint on every board.
        btnHint = MakeBtn("💡 Give a Hint")
        AddHandler btnHint.Click, AddressOf btnHint_Click
        pnlRight.Controls.Add(btnHint)

        btnManualSave = MakeBtn("📘 Save Progress")
        AddHandler btnManualSave.Click, AddressOf btnManualSave_Click
        pnlRight.Controls.Add(btnManualSave)

        ' Timer control
        gameTimer = New Timer() With {.Interval = 500}
        ' The timer is created stopped, and the first click on a board starts it. The 500 ms
        ' interval refreshes the seconds display at least once per second.
        AddHandler gameTimer.Tick, AddressOf gameTimer_Tick
    End Sub


    ''' <summary>
    ''' Gives the sidebar buttons one shared size and flat style.
    ''' </summary>
    Public Function MakeBtn(text As String) As Button
        Return New Button() With {
        .Text = text,
        .Width = 250,
        .Height = 55,
        .BackColor = Color.Bisque,
        .FlatStyle = FlatStyle.Flat
    }
    End Function

    Private Sub SetupUI2()
        ' --- Form styling ---
        Me.Text = $"🏺 Archaeological Dig Adventure - Level {currentLevel}"
        Me.ClientSize = New Size(1000, 730)
        Me.FormBorderStyle = FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.StartPosition = FormStartPosition.CenterScreen
        Me.BackColor = Color.AntiqueWhite

        ' --- Title Label ---
        lblTitle = New Label() With {
        .Text = "🏺 Archaeological Dig Adventure!",
        .Font = New Font("Segoe UI", 24, FontStyle.Bold),
        .ForeColor = Color.DarkGoldenrod,
        .BackColor = Color.Bisque,
        .TextAlign = ContentAlignment.MiddleCenter,
        .AutoSize = False,
        .Size = New Size(Me.ClientSize.Width - 40, 70),
        .Location = New Point(20, 10)
    }
        Me.Controls.Add(lblTitle)

        ' --- Sandbox panel ---
        pnlSandbox = New Panel() With {
        .Location = New Point(20, lblTitle.Bottom + 20),
        .Size = New Size(gridCols * cellSize + 2, gridRows * cellSize + 2),
        .BackColor = Color.SandyBrown,
        .BorderStyle = BorderStyle.FixedSingle
    }
        AddHandler pnlSandbox.Paint, AddressOf pnlSandbox_Paint
        AddHandler pnlSandbox.MouseClick, AddressOf pnlSandbox_MouseClick
        Me.Controls.Add(pnlSandbox)

        ' --- Sidebar layout for controls and stats ---
        Dim sidebarX As Integer = pnlSandbox.Right + 30
        Dim sidebarY As Integer = pnlSandbox.Top
        Dim labelWidth As Integer = 220
        Dim btnHeight As Integer = 60
        Dim spacing As Integer = 14

        ' --- New Dig Button ---
        btnNewDig = New Button() With {
        .Text = "🪓 New Dig",
        .Location = New Point(sidebarX, sidebarY),
        .Size = New Size(labelWidth, btnHeight)
    }
        AddHandler btnNewDig.Click, AddressOf btnNewDig_Click
        Me.Controls.Add(btnNewDig)
        sidebarY += btnHeight + spacing

        ' --- Difficulty ComboBox ---
        cmbDifficulty = New ComboBox() With {
        .DropDownStyle = ComboBoxStyle.DropDownList,
        .Location = New Point(sidebarX, sidebarY),
        .Size = New Size(labelWidth, 40)
    }
        cmbDifficulty.Items.AddRange({"Easy (few treasures)", "Medium", "Hard (many treasures)"})
        cmbDifficulty.SelectedIndex = 1
        AddHandler cmbDifficulty.SelectedIndexChanged, AddressOf cmbDifficulty_SelectedIndexChanged
        Me.Controls.Add(cmbDifficulty)
        sidebarY += cmbDifficulty.Height + spacing + 10

        ' --- Timer Label ---
        lblTimer = New Label() With {
        .Text = "⏱ Time: 00:00",
        .Location = New Point(sidebarX, sidebarY),
        .AutoSize = True,
        .Font = New Font(Me.Font.FontFamily, 18, FontStyle.Bold)
    }
        Me.Controls.Add(lblTimer)
        sidebarY += lblTimer.Height + spacing

        ' --- Found Label ---
        lblFound = New Label() With {
        .Text = "💎 Found: 0 / 0",
        .Location = New Point(sidebarX, sidebarY),
        .AutoSize = True,
        .Font = New Font(Me.Font.FontFamily, 18, FontStyle.Bold)
    }
        Me.Controls.Add(lblFound)
        sidebarY += lblFound.Height + spacing

        ' --- Score Label ---
        lblScore = New Label() With {
        .Text = "🏆 Score: 0",
        .Location = New Point(sidebarX, sidebarY),
        .AutoSize = True,
        .Font = New Font(Me.Font.FontFamily, 18, FontStyle.Bold)
    }
        Me.Controls.Add(lblScore)
        sidebarY += lblScore.Height + spacing

        ' --- Strokes Label ---
        lblEnergy = New Label() With {
        .Text = "🖌️ Strokes: 25",
        .Location = New Point(sidebarX, sidebarY),
        .AutoSize = True,
        .Font = New Font(Me.Font.FontFamily, 18, FontStyle.Bold),
        .ForeColor = Color.DarkSlateBlue
    }
        Me.Controls.Add(lblEnergy)
        sidebarY += lblEnergy.Height + spacing

        ' --- Instructions Label ---
        lblInstructions = New Label() With {
        .Text = "Click on the sand squares to uncover hidden treasures!" & vbCrLf &
                "Each rarity gives more points!",
        .Location = New Point(sidebarX, sidebarY),
        .Size = New Size(260, 100),
        .Font = New Font(Me.Font.FontFamily, 14, FontStyle.Regular)
    }
        Me.Controls.Add(lblInstructions)
        sidebarY += lblInstructions.Height + spacing


        ' --- Sound Toggle Button ---
        btnSoundToggle = New Button() With {
            .Text = "🔈 Sound: ON",
            .Location = New Point(sidebarX, sidebarY - 10),
            .Size = New Size(labelWidth, btnHeight)
        }
        AddHandler btnSoundToggle.Click, AddressOf btnSoundToggle_Click
        Me.Controls.Add(btnSoundToggle)
        sidebarY += btnHeight + spacing

        ' --- Save Log Button ---
        btnSaveLog = New Button() With {
            .Text = "💾 Save Log",
            .Location = New Point(sidebarX, sidebarY - 10),
            .Size = New Size(labelWidth, btnHeight)
        }
        AddHandler btnSaveLog.Click, AddressOf btnSaveLog_Click
        Me.Controls.Add(btnSaveLog)
        sidebarY += btnHeight + spacing

        ' --- Hint Button ---
        btnHint = New Button() With {
            .Text = "💡 Give a Hint",
            .Location = New Point(sidebarX, sidebarY - 10),
            .Size = New Size(labelWidth, btnHeight)
        }
        AddHandler btnHint.Click, AddressOf btnHint_Click
        Me.Controls.Add(btnHint)

        btnManualSave = New Button() With {
    .Text = "💾 Save Progress",
    .Location = New Point(sidebarX + 300, sidebarY),
    .Size = New Size(labelWidth, btnHeight)
}
        AddHandler btnManualSave.Click, AddressOf btnManualSave_Click
        Me.Controls.Add(btnManualSave)

        ' --- Timer ---
        gameTimer = New Timer() With {.Interval = 500}
        AddHandler gameTimer.Tick, AddressOf gameTimer_Tick


    End Sub


    ' ---------------------------------------------------------------------
    '  GAME LOGIC
    ' ---------------------------------------------------------------------
    Private Sub InitializeGame(Optional keepScore As Boolean = False)
        ' Scale grid size by level
        gridCols = 10 + (currentLevel - 1) * GRID_INCREASE
        ' For example, level 3 gives 10 + 2×2 = 14 columns and 14 rows.
        gridRows = 10 + (currentLevel - 1) * GRID_INCREASE
        ' Squares are 48 pixels, or smaller where the grid would reach past the bottom of the form.
        ' The panel is that many squares plus a 2-pixel border allowance.
        cellSize = Math.Min(48, (Me.ClientSize.Height - pnlSandbox.Margin.Top - 2) \ gridRows)
        pnlSandbox.Size = New Size(gridCols * cellSize + 2, gridRows * cellSize + 2)

        ' Set treasure count per difficulty
        Dim totalCells As Integer = gridCols * gridRows
        ' Any other index matches no case and keeps the previous treasureCount.
        Select Case cmbDifficulty.SelectedIndex
            Case 0
                ' Math.Max keeps at least one treasure, and CInt rounds to the nearest integer,
                ' ties to even. For example, Medium on level 1 is 100 × 0.2 = 20.
                treasureCount = Math.Max(1, CInt(totalCells * 0.15))
            Case 1
                treasureCount = Math.Max(1, CInt(totalCells * 0.2))
            Case 2
                treasureCount = Math.Max(1, CInt(totalCells * 0.25))
        End Select

        ' Increase treasure count exponentially per level
        treasureCount = CInt(treasureCount * Math.Pow(TREASURE_INCREASE_FACTOR, currentLevel - 1))

        ' At this point treasureCount includes the level factor; for example, Medium on level 2 is
        ' 144 × 0.2 = 28.8 → 29, then 29 × 1.2 = 34.8 → 35. ReDim creates fresh arrays, so every
        ' cell starts empty and unrevealed.
        ReDim treasures(gridCols - 1, gridRows - 1)
        ReDim revealed(gridCols - 1, gridRows - 1)

        ' Random placement
        Dim rnd As New Random()
        ' Draws random cells and retries on occupied ones, so no cell gets two treasures and
        ' exactly treasureCount are placed.
        Dim placed As Integer = 0
        While placed < treasureCount
            Dim c = rnd.Next(0, gridCols)
            Dim r = rnd.Next(0, gridRows)
            If treasures(c, r).Name Is Nothing Then
                treasures(c, r) = GetRandomTreasure(rnd)
                placed += 1
            End If
        End While

        foundCount = 0
        ' With keepScore, the score carries over from the previous level or from the save file.
        If Not keepScore Then totalScore = 0
        ' Every level gets five strokes more than its treasures, and at least 25.
        brushStrokes = Math.Max(25, treasureCount + 5)

        ' The labels are set here rather than in SetupUI, so every board, the first included,
        ' shows its own counts.
        lblFound.Text = $"💎 Found: {foundCount} / {treasureCount}"
        lblScore.Text = $"🏆 Score: {totalScore}"
        lblEnergy.Text = $"🖌️ Strokes: {brushStrokes}"
        digLog.Clear()
        lblTimer.Text = "⏱ Time: 00:00"
        ' With running False, timer ticks leave the label alone, and the next click restarts the
        ' clock from that click.
        running = False
        hintsUsed = 0
        btnHint.Enabled = True

        ' Repaints the whole panel, because the grid size and every cell may have changed.
        pnlSandbox.Invalidate()

        ' Update window title
        Me.Text = $"🏺 Archaeological Dig Adventure - Level {currentLevel}"
    End Sub


    Private Sub InitializeGame2()
        ' Set treasure count per difficulty
        Dim totalCells As Integer = gridCols * gridRows
        Select Case cmbDifficulty.SelectedIndex
            Case 0 : treasureCount = Math.Max(1, CInt(totalCells * 0.15))
            Case 1 : treasureCount = Math.Max(1, CInt(totalCells * 0.2))
            Case 2 : treasureCount = Math.Max(1, CInt(totalCells * 0.25))
        End Select

        ReDim treasures(gridCols - 1, gridRows - 1)
        ReDim revealed(gridCols - 1, gridRows - 1)

        ' Random placement
        Dim rnd As New Random()
        Dim placed As Integer = 0
        While placed < treasureCount
            Dim c = rnd.Next(0, gridCols)
            Dim r = rnd.Next(0, gridRows)
            If treasures(c, r).Name Is Nothing Then
                treasures(c, r) = GetRandomTreasure(rnd)
                placed += 1
            End If
        End While

        foundCount = 0
        totalScore = 0
        brushStrokes = Math.Max(25, treasureCount + 5) ' Reset strokes per level
        lblFound.Text = $"💎 Found: {foundCount} / {treasureCount}"
        lblScore.Text = $"🏆 Score: {totalScore}"
        lblEnergy.Text = $"🖌️ Strokes: {brushStrokes}"
        digLog.Clear()
        lblTimer.Text = "⏱ Time: 00:00"
        running = False
        hintsUsed = 0
        btnHint.Enabled = True
        pnlSandbox.Invalidate()
    End Sub

    ''' <summary>
    ''' Picks a rarity from a roll of 0 to 99, then picks uniformly within that rarity; for example,
    ''' a roll of 97 is Legendary and yields the Crown or the Golden Idol with equal chance.
    ''' </summary>
    Private Function GetRandomTreasure(rnd As Random) As TreasureInfo
        ' Weighted random: Common 70%, Rare 25%, Legendary 5%
        Dim roll = rnd.Next(100)
        Dim chosenRarity As String
        If roll < 70 Then
            chosenRarity = "Common"
        ElseIf roll < 95 Then
            chosenRarity = "Rare"
        Else
            chosenRarity = "Legendary"
        End If
        ' Filter by chosen rarity
        Dim pool = allTreasures.Where(Function(t) t.Rarity = chosenRarity).ToList()
        ' Requires a non-empty pool, which allTreasures as filled in LoadResources meets for all
        ' three rarities.
        Return pool(rnd.Next(pool.Count))
    End Function

    ' ---------------------------------------------------------------------
    '  PAINTING FUNCTIONS
    ' ---------------------------------------------------------------------
    Private Sub pnlSandbox_Paint(sender As Object, e As PaintEventArgs)
        ' Draws every cell on each paint; a partial Invalidate from a click only limits which
        ' pixels actually change.
        Dim g = e.Graphics
        g.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias

        For col = 0 To gridCols - 1
            For row = 0 To gridRows - 1
                ' Each square is inset 1 pixel on every side, leaving a 2-pixel gutter between
                ' neighbours; with cellSize 48, column 2 starts at x 97 and is 46 wide.
                Dim rect = New Rectangle(col * cellSize + 1, row * cellSize + 1, cellSize - 2, cellSize - 2)
                If revealed(col, row) Then
                    g.FillRectangle(Brushes.BurlyWood, rect)
                    If treasures(col, row).Name IsNot Nothing Then
                        Dim img = treasures(col, row).Image
                        ' Fits the image in the square and keeps its aspect ratio: a 128×64 image
                        ' in a 46×46 square scales by min(0.36, 0.72) ≈ 0.36 to about 46×23. It is
                        ' then centred with a vertical offset of about 11.
                        Dim scale As Single = CSng(Math.Min(rect.Width / img.Width, rect.Height / img.Height))
                        g.DrawImage(img,
                        rect.Left + (rect.Width - img.Width * scale) \ 2,
                        rect.Top + (rect.Height - img.Height * scale) \ 2,
                        img.Width * scale, img.Height * scale)
                        ' A gold frame marks a found treasure, while a brushed empty cell keeps
                        ' the thin outline.
                        Using p As New Pen(Color.Gold, 3)
                            g.DrawRectangle(p, rect)
                        End Using
                    Else
                        g.DrawRectangle(Pens.DarkGoldenrod, rect)
                    End If
                Else
                    g.FillRectangle(Brushes.SandyBrown, rect)
                    g.DrawRectangle(Pens.DarkGoldenrod, rect)
                End If
            Next
        Next
        ' Drawn after the grid, so the red frame sits on top of the cell's own outline.
        If highlightCell.HasValue Then
            Dim hx = highlightCell.Value.Item1
            Dim hy = highlightCell.Value.Item2
            ' The frame is drawn only when the stored coordinate lies inside the current grid.
            If hx >= 0 AndAlso hx < gridCols AndAlso hy >= 0 AndAlso hy < gridRows Then
                Dim rect = New Rectangle(hx * cellSize + 1, hy * cellSize + 1, cellSize - 2, cellSize - 2)
                Using redPen As New Pen(Color.Red, 4)
                    e.Graphics.DrawRectangle(redPen, rect)
                End Using
            End If
        End If

    End Sub

    ' ---------------------------------------------------------------------
    '  CLICK HANDLER
    ' ---------------------------------------------------------------------
    Private Sub pnlSandbox_MouseClick(sender As Object, e As MouseEventArgs)
        ' Right and middle clicks are ignored.
        If e.Button <> MouseButtons.Left Then Exit Sub
        ' Integer division maps pixels to cells; with cellSize 48, x = 100 gives column 2.
        Dim col = e.X \ cellSize
        Dim row = e.Y \ cellSize
        ' The panel is 2 pixels larger than the grid, so a click on its last pixels can give col =
        ' gridCols (for example x = 481 with 10 columns of 48). This check drops such clicks.
        If col < 0 OrElse col >= gridCols OrElse row < 0 OrElse row >= gridRows Then Exit Sub

        ' The clock starts on the board's first left click inside the grid, before the checks
        ' below decide whether that click brushes anything.
        If Not running Then
            startTime = Date.Now
            running = True
            gameTimer.Start()
        End If

        ' Clicking an already brushed cell costs no stroke; only new cells spend one.
        If revealed(col, row) Then
            MessageBox.Show("Already brushed here!", "Try another spot", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Exit Sub
        End If

        ' Check if player has enough strokes
        If brushStrokes <= 0 Then
            MessageBox.Show("You're out of brush strokes! Start a new dig.", "No Energy", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Exit Sub
        End If

        ' A stroke is spent on every new cell, whether it holds a treasure or not.
        brushStrokes -= 1
        lblEnergy.Text = $"🖌️ Strokes: {brushStrokes}"

        revealed(col, row) = True
        ' Repaints only this cell, using the full cell rectangle including its gutter.
        pnlSandbox.Invalidate(New Rectangle(col * cellSize, row * cellSize, cellSize, cellSize))
        Dim t = treasures(col, row)
        If t.Name IsNot Nothing Then
            foundCount += 1
            totalScore += t.Points
            lblFound.Text = $"💎 Found: {foundCount} / {treasureCount}"
            lblScore.Text = $"🏆 Score: {totalScore}"
            ' Date.Now:T formats the time with the current culture's long time pattern.
            digLog.Add($"Found a {t.Rarity} {t.Name} ({t.Points} pts) at ({col},{row}) at {Date.Now:T}")
            If soundEnabled Then sndFound.Play()
        End If

        ' Checked on every click, but only a treasure find changes foundCount, so the level ends
        ' on the click that uncovers the last treasure.
        If foundCount >= treasureCount Then
            running = False
            gameTimer.Stop()
            If soundEnabled Then sndComplete.Play()

            ' Energy bonus
            Dim energyBonus As Integer = brushStrokes * ENERGY_BONUS_MULTIPLIER
            ' For example, 35 treasures give 40 strokes; finding them all with 2 misses leaves 40
            ' − 37 = 3 strokes, a bonus of 15.
            totalScore += energyBonus
            lblScore.Text = $"🏆 Score: {totalScore}"

            ' Minutes and Seconds are TimeSpan components, so the display counts minutes within
            ' the hour.
            Dim elapsed = Date.Now - startTime
            digLog.Add($"Level {currentLevel} complete! Time: {elapsed.Minutes:00}:{elapsed.Seconds:00} | Total Score: {totalScore} | Bonus: {energyBonus}")
            ' InitializeGame below clears digLog, so this level's lines are put back after it for
            ' Save Log.
            Dim finishedLog = digLog.ToList()

            ' Check if this was the final level
            If currentLevel < MAX_LEVEL Then
                MessageBox.Show($"🎉 Level {currentLevel} complete! Moving to Level {currentLevel + 1}..." & vbCrLf &
                                $"Time: {elapsed.Minutes:00}:{elapsed.Seconds:00}" & vbCrLf &
                                $"Energy Bonus: +{energyBonus} pts" & vbCrLf &
                                $"Total Score: {totalScore}",
                                "Level Complete")

                currentLevel += 1
                ' This is saved after currentLevel is incremented, so loading resumes at the next
                ' level with the score so far.
                SaveProgress()
                ' Builds the next, larger board as soon as the message box is closed.
                InitializeGame(keepScore:=True) ' Start next level, keep total score
            Else
                MessageBox.Show($"🏆 Congratulations! You completed all {MAX_LEVEL} levels!" & vbCrLf &
                                $"Final Score: {totalScore}",
                                "Adventure Complete")
                ' The game goes back to level 1 with score 0, because keepScore defaults to False.
                ' The file is saved after that, so loading resumes there too.
                currentLevel = 1
                InitializeGame() ' restart from level 1
                SaveProgress()
            End If
            ' The new board has logged nothing yet, so after this the log holds exactly the
            ' finished level's lines.
            digLog.AddRange(finishedLog)
        End If

    End Sub

    ' ---------------------------------------------------------------------
    '  TIMER
    ' ---------------------------------------------------------------------
    Private Sub gameTimer_Tick(sender As Object, e As EventArgs)
        ' Ticks between boards, or after a level ends, leave the label unchanged.
        If running Then
            Dim elapsed = Date.Now - startTime
            lblTimer.Text = $"⏱ Time: {elapsed.Minutes:00}:{elapsed.Seconds:00}"
        End If
    End Sub

    ' ---------------------------------------------------------------------
    '  BUTTONS & SETTINGS
    ' ---------------------------------------------------------------------
    Private Sub btnNewDig_Click(sender As Object, e As EventArgs)
        ' Keeps the current level but resets the score to 0, because keepScore defaults to False;
        ' the save file changes only at the next save.
        InitializeGame()
    End Sub

    Private Sub cmbDifficulty_SelectedIndexChanged(sender As Object, e As EventArgs)
        ' Discards the current board and score and deals a new board at the same level with the
        ' new treasure density.
        InitializeGame()
    End Sub

    Private Sub btnSoundToggle_Click(sender As Object, e As EventArgs)
        ' Only affects later Play calls; a sound already playing is not stopped.
        soundEnabled = Not soundEnabled
        btnSoundToggle.Text = If(soundEnabled, "🔈 Sound: ON", "🔇 Sound: OFF")
    End Sub

    Private Sub btnSaveLog_Click(sender As Object, e As EventArgs)
        ' The suggested file name carries the current date and time to the second.
        Using dlg As New SaveFileDialog With {
            .Filter = "Text files (*.txt)|*.txt|All files (*.*)|*.*",
            .FileName = $"dig-log-{Date.Now:yyyyMMdd-HHmmss}.txt"
        }
            If dlg.ShowDialog = DialogResult.OK Then
                Try
                    ' Writes the lines in order; after a finished level, these are that level's
                    ' lines, restored after the board reset.
                    File.WriteAllLines(dlg.FileName, digLog)
                    MessageBox.Show("Log saved!", "Saved", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Catch ex As Exception
                    ' A read-only or locked file cannot be written.
                    MessageBox.Show($"Could not save the log: {ex.Message}", "Save Log", MessageBoxButtons.OK, MessageBoxIcon.Error)
                End Try
            End If
        End Using
    End Sub

    ''' <summary>
    ''' Assigned in SetupUI.
    ''' </summary>
    Private btnHint As Button

    ''' <summary>
    ''' Each shown hint uses one of MAX_HINTS; the "no more treasures" case does not count as a
    ''' hint.
    ''' </summary>
    Private Sub btnHint_Click(sender As Object, e As EventArgs)
        If hintsUsed >= MAX_HINTS Then
            MessageBox.Show("You've used all your hints!", "Hint", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Exit Sub
        End If

        ' Find all unrevealed treasures
        Dim hiddenTreasures As New List(Of (Integer, Integer, String))
        For x = 0 To gridCols - 1
            For y = 0 To gridRows - 1
                ' Collects every treasure not yet brushed, with its coordinates.
                If Not revealed(x, y) AndAlso treasures(x, y).Name IsNot Nothing Then
                    hiddenTreasures.Add((x, y, treasures(x, y).Name))
                End If
            Next
        Next

        If hiddenTreasures.Count = 0 Then
            MessageBox.Show("No more hidden treasures!", "Hint", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Exit Sub
        End If

        ' Pick a random square
        Dim rnd As New Random()
        ' The reference square is random over the whole grid and may already be brushed; if it
        ' holds a hidden treasure, the reported distance is 0.
        Dim tx = rnd.Next(0, gridCols)
        Dim ty = rnd.Next(0, gridRows)

        ' Find the nearest hidden treasure
        Dim nearest = hiddenTreasures.OrderBy(Function(t) Math.Sqrt((t.Item1 - tx) ^ 2 + (t.Item2 - ty) ^ 2)).First()
        ' CInt rounds to the nearest whole block: √2 ≈ 1.41 reports 1, and √8 ≈ 2.83 reports 3.
        Dim distance = CInt(Math.Sqrt((nearest.Item1 - tx) ^ 2 + (nearest.Item2 - ty) ^ 2))

        ' Briefly highlight only the chosen square
        highlightCell = (tx, ty)
        ' Repaints the whole panel so the red frame appears.
        pnlSandbox.Invalidate()

        ' A one-shot timer clears the highlight after one second and then disposes itself.
        ' WinForms timers keep ticking while the message box below is open, so the frame can
        ' disappear before the box is closed.
        Dim hintTimer As New Timer With {.Interval = 1000}
        AddHandler hintTimer.Tick, Sub()
                                       highlightCell = Nothing
                                       pnlSandbox.Invalidate()
                                       hintTimer.Stop()
                                       hintTimer.Dispose()
                                   End Sub
        hintTimer.Start()

        ' Show the hint for the nearest treasure
        MessageBox.Show($"💡 From ({tx},{ty}), the nearest hidden treasure is about {distance} blocks away!", "Hint", MessageBoxButtons.OK, MessageBoxIcon.Information)
        ' The hint is counted only after its message box is dismissed.
        hintsUsed += 1
    End Sub

    Private Sub btnHint2_Click(sender As Object, e As EventArgs)
        If hintsUsed >= MAX_HINTS Then
            MessageBox.Show("You've used all your hints!", "Hint", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Exit Sub
        End If

        ' Find all unrevealed treasures
        Dim hiddenTreasures As New List(Of (Integer, Integer, String))
        For x = 0 To gridCols - 1
            For y = 0 To gridRows - 1
                If Not revealed(x, y) AndAlso treasures(x, y).Name IsNot Nothing Then
                    hiddenTreasures.Add((x, y, treasures(x, y).Name))
                End If
            Next
        Next

        If hiddenTreasures.Count = 0 Then
            MessageBox.Show("No more hidden treasures!", "Hint", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Exit Sub
        End If

        ' Pick a random hidden treasure
        Dim rnd As New Random()
        Dim target = hiddenTreasures(rnd.Next(hiddenTreasures.Count))
        ' Approximate quadrant
        Dim quadrant As String = If(target.Item2 < gridRows / 2, "north", "south") & " " & If(target.Item1 < gridCols / 2, "west", "east")

        MessageBox.Show($"A hidden treasure lies to the {quadrant} quadrant!", "Hint", MessageBoxButtons.OK, MessageBoxIcon.Information)
        hintsUsed += 1
    End Sub

    ''' <summary>
    ''' Stores only the level and the running score as JSON. The board, revealed cells and log are
    ''' not part of SaveData, so loading starts a fresh board at the saved level.
    ''' </summary>
    Private Sub SaveProgress()
        Dim data As New SaveData With {
        .Level = currentLevel,
        .Score = totalScore
    }
        Dim json = JsonSerializer.Serialize(data)
        File.WriteAllText(saveFile, json)
    End Sub

    ''' <summary>
    ''' Runs before the controls exist, so it only sets fields. Values are clamped: a saved Level of
    ''' 9 loads as 5, 0 loads as 1, and a negative score becomes 0.
    ''' </summary>
    Private Sub LoadProgress()
        If File.Exists(saveFile) Then
            Try
                Dim json = File.ReadAllText(saveFile)
                Dim data = JsonSerializer.Deserialize(Of SaveData)(json)
                ' Deserialize returns Nothing for the JSON literal null; in that case the field
                ' initializers' level 1 and score 0 stay.
                If data IsNot Nothing Then
                    currentLevel = Math.Max(1, Math.Min(MAX_LEVEL, data.Level))
                    totalScore = Math.Max(0, data.Score)
                End If
            Catch ex As Exception
                ' Corrupted file? Reset
                MessageBox.Show("Save file corrupted — starting fresh.")
                ' Any read or parse failure lands here and falls back to level 1 with score 0.
                currentLevel = 1
                totalScore = 0
            End Try
        Else
            ' First run
            currentLevel = 1
            totalScore = 0
        End If
    End Sub

    Private btnManualSave As Button

    ''' <summary>
    ''' Can be used mid-level, and the saved score then includes the points found so far on the
    ''' current board.
    ''' </summary>
    Private Sub btnManualSave_Click(sender As Object, e As EventArgs)
        SaveProgress()
        MessageBox.Show("Progress saved!", "Saved", MessageBoxButtons.OK, MessageBoxIcon.Information)
    End Sub

End Class
