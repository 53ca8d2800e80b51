Imports System.IO
Imports System.Media
Imports System.Reflection
Imports System.Text.RegularExpressions
Imports Xunit

''' <summary>
''' One test for each job of the game, through Form1 as the player meets it: its buttons, its sand
''' panel, its labels, the save file and the messages it shows. Mono keeps WinForms timers ticking
''' while a modal box is open, so a timer reads and closes each box that the form opens.
''' </summary>
Public Class FormJobsTests
    Implements IDisposable

    ''' <summary>
    ''' Private instance fields of Form1 and protected methods of Control are reached through these
    ''' flags, since the tests drive the form from outside.
    ''' </summary>
    Private Const Hidden As BindingFlags = BindingFlags.NonPublic Or BindingFlags.Instance
    ''' <summary>
    ''' The tests read this file back and compare it with exact JSON text, so every save that the
    ''' form makes must land here.
    ''' </summary>
    Private ReadOnly saveFile As String
    ''' <summary>
    ''' Holds the text of each message box in the order CloseBoxes closed it. Tests compare whole
    ''' lists, so a box the player did not expect fails the test.
    ''' </summary>
    Private ReadOnly messages As New List(Of String)
    Private form As Form1
    ''' <summary>
    ''' This is a WinForms timer, so its ticks run on the test thread whenever messages are pumped,
    ''' including inside a modal box's own loop.
    ''' </summary>
    Private ticker As Timer
    ''' <summary>The save dialog gets this name and Save, or Cancel while it is Nothing.</summary>
    Private logFile As String
    ''' <summary>Runs while a message is open, after it is kept.</summary>
    Private whileOpen As Action

    Public Sub New()
        ' The save file goes to a folder of this test's own, never the player's.
        Dim folder = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
        Directory.CreateDirectory(folder)
        ' This is set before any Form1 is built, so the path where the form saves resolves into
        ' the fresh folder, which saveFile then names.
        Environment.SetEnvironmentVariable("XDG_CONFIG_HOME", folder)
        saveFile = Path.Combine(folder, "DigAdventureSave.json")
    End Sub

    ''' <summary>
    ''' The timer is disposed first, so no tick can reach a form that is already disposed.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        ticker?.Dispose()
        form?.Dispose()
    End Sub

    <Fact>
    Public Sub Start_OpensLevel1WithAMediumDig()
        Open()
        Assert.EndsWith("Archaeological Dig Adventure - Level 1", form.Text)
        Assert.Equal(New Size(482, 482), CType(Field("pnlSandbox"), Control).Size)
        ' The default Medium dig on level 1 means 20 treasures and 25 strokes.
        Assert.Equal("Medium", Text("cmbDifficulty"))
        Assert.EndsWith("Found: 0 / 20", Text("lblFound"))
        Assert.EndsWith("Strokes: 25", Text("lblEnergy"))
    End Sub

    ''' <summary>
    ''' Level 3 and score 120 are kept as they are. Level 9 is brought down to 5, and a score of -5
    ''' is raised to 0. Text that is not JSON starts level 1 at score 0 with one message.
    ''' </summary>
    <Theory>
    <InlineData("{""Level"":3,""Score"":120}", 3, 120, 56, Nothing)>
    <InlineData("{""Level"":9,""Score"":-5}", 5, 0, 135, Nothing)>
    <InlineData("not json", 1, 0, 20, "Save file corrupted — starting fresh.")>
    Public Sub ResumeProgress_RestoresLevelAndScoreWithinBounds(save As String, level As Integer, score As Integer, treasureTotal As Integer, message As String)
        Open(save)
        Assert.EndsWith($"Level {level}", form.Text)
        Assert.EndsWith($"Score: {score}", Text("lblScore"))
        ' The grid side grows by 2 per level: 10 at level 1, 14 at level 3 and 18 at level 5.
        Assert.Equal(10 + (level - 1) * 2, CType(Field("treasures"), Array).GetLength(1))
        ' Every row of the sand panel lies inside the window, where it can be clicked.
        Dim panel = CType(Field("pnlSandbox"), Control)
        ' The panel's client area is mapped to screen and then to form coordinates, so even the
        ' 18-square grid must fit inside the window.
        Assert.True(form.ClientRectangle.Contains(form.RectangleToClient(panel.RectangleToScreen(panel.ClientRectangle))))
        Assert.EndsWith($"Found: 0 / {treasureTotal}", Text("lblFound"))
        ' SingleOrDefault gives Nothing when no box opened, which matches the first two cases, and
        ' it throws if more than one opened.
        Assert.Equal(message, messages.SingleOrDefault())
    End Sub

    <Fact>
    Public Sub DigASquare_UncoversItForOneStroke()
        Open()
        ' Squares lists squares column by column, so index 0 is the first such square in column 0
        ' or later.
        Dim sand = Squares(False)(0), treasure = Squares(True)(0)
        Dig(sand)
        Assert.EndsWith("Found: 0 / 20", Text("lblFound"))
        ' Digging sand also costs a stroke, so two digs take 25 down to 23, and only the treasure
        ' adds to Found.
        Dig(treasure)
        Assert.EndsWith("Strokes: 23", Text("lblEnergy"))
        Assert.EndsWith("Found: 1 / 20", Text("lblFound"))
        Assert.EndsWith($"Score: {Points(treasure)}", Text("lblScore"))
        Dim picture = Paint()
        ' The centre of a cell is sampled, taking 48 px per square, where a brushed sand square
        ' shows BurlyWood.
        Assert.Equal(Color.BurlyWood.ToArgb(), picture.GetPixel(sand.X * 48 + 24, sand.Y * 48 + 24).ToArgb())
        ' One pixel inside the left edge, halfway down, an uncovered treasure shows Gold.
        Assert.Equal(Color.Gold.ToArgb(), picture.GetPixel(treasure.X * 48 + 1, treasure.Y * 48 + 24).ToArgb())
    End Sub

    <Fact>
    Public Sub DigASquare_AlreadyBrushedOrOutOfStrokes_CostsNothing()
        Open()
        Dim sand = Squares(False)
        Dig(sand(0))
        ' A second dig on the same square opens a message and leaves the strokes at 24.
        Dig(sand(0))
        Assert.EndsWith("Strokes: 24", Text("lblEnergy"))
        ' Twenty-four more sand digs use the remaining strokes, so the 26th dig hits the empty
        ' case. Ordinary digs open no box, as the exact two-message list shows.
        sand.Skip(1).Take(24).ToList().ForEach(AddressOf Dig)
        Dig(sand(25))
        Assert.EndsWith("Strokes: 0", Text("lblEnergy"))
        Assert.Equal({"Already brushed here!", "You're out of brush strokes! Start a new dig."}, messages)
    End Sub

    <Fact>
    Public Sub Clock_StartsOnTheFirstClick()
        Open()
        ' With no click yet, 1.1 s of pumped messages leaves the clock at zero. After the first
        ' dig, 1.6 s is enough for one second to show.
        Pump(1100)
        Assert.EndsWith("Time: 00:00", Text("lblTimer"))
        Dig(Squares(False)(0))
        Pump(1600)
        Assert.EndsWith("Time: 00:01", Text("lblTimer"))
    End Sub

    <Fact>
    Public Sub CompleteALevel_AddsTheBonusSavesAndMovesOn()
        Open()
        Dim treasures = Squares(True)
        ' The expected score is the points of every treasure plus a fixed 25 added when the level
        ' is completed.
        Dim score = treasures.Sum(AddressOf Points) + 5 * 5
        treasures.ForEach(AddressOf Dig)
        Assert.Contains("Level 1 complete!", messages.Single())
        Assert.EndsWith("Level 2", form.Text)
        Assert.EndsWith($"Score: {score}", Text("lblScore"))
        ' The save holds the new level and the total, written as compact JSON with no spaces.
        Assert.Equal($"{{""Level"":2,""Score"":{score}}}", File.ReadAllText(saveFile))
    End Sub

    <Fact>
    Public Sub CompleteALevel_AfterLevel5_StartsOverAtLevel1()
        ' On completing level 5, play goes back to level 1 and both the score and the save are
        ' reset to 0.
        Open("{""Level"":5,""Score"":0}")
        Squares(True).ForEach(AddressOf Dig)
        Assert.Contains("Congratulations! You completed all 5 levels!", messages.Single())
        Assert.EndsWith("Level 1", form.Text)
        Assert.EndsWith("Score: 0", Text("lblScore"))
        Assert.Equal("{""Level"":1,""Score"":0}", File.ReadAllText(saveFile))
    End Sub

    <Fact>
    Public Sub NewDig_ResetsScoreStrokesAndHints()
        Open("{""Level"":2,""Score"":50}")
        Dig(Squares(False)(0))
        ' These three clicks use up all the hints, and the New Dig click after them must restore
        ' the hints.
        Click("btnHint", 3)
        Click("btnNewDig")
        Click("btnHint")
        Assert.EndsWith("Level 2", form.Text)
        Assert.EndsWith("Score: 0", Text("lblScore"))
        ' On level 2 a new dig gives 40 strokes. messages(3) is the fourth box, which is the hint
        ' given after the reset.
        Assert.EndsWith("Strokes: 40", Text("lblEnergy"))
        Assert.Contains("nearest hidden treasure", messages(3))
    End Sub

    <Fact>
    Public Sub Difficulty_SetsTheShareOfTreasure()
        Open()
        Dim difficulty = CType(Field("cmbDifficulty"), ComboBox)
        ' Changing the index raises the form's change handler, which lays out a new dig: index 0
        ' gives 15 treasures and index 2 gives 25.
        difficulty.SelectedIndex = 0
        Assert.EndsWith("Found: 0 / 15", Text("lblFound"))
        Assert.Equal(15, Squares(True).Count)
        difficulty.SelectedIndex = 2
        Assert.EndsWith("Found: 0 / 25", Text("lblFound"))
        Assert.Equal(25, Squares(True).Count)
    End Sub

    <Fact>
    Public Sub SoundToggle_SilencesTheFoundSound()
        Open()
        Dim treasures = Squares(True)
        Dim wav As New MemoryStream()
        ' The form's found sound is copied into a PlayedStream and put back through reflection, so
        ' the test can see whether the player read it.
        CType(Field("sndFound"), SoundPlayer).Stream.CopyTo(wav)
        Dim found As New PlayedStream(wav.ToArray())
        GetType(Form1).GetField("sndFound", Hidden).SetValue(form, New SoundPlayer(found))
        Click("btnSoundToggle")
        Assert.EndsWith("Sound: OFF", Text("btnSoundToggle"))
        Dig(treasures(0))
        ' SpinUntil returns False when 500 ms pass without a read. When sound is on, up to 5 s are
        ' allowed because playback may start on another thread.
        Assert.False(Threading.SpinWait.SpinUntil(Function() found.Played, 500))
        Click("btnSoundToggle")
        Assert.EndsWith("Sound: ON", Text("btnSoundToggle"))
        Dig(treasures(1))
        Assert.True(Threading.SpinWait.SpinUntil(Function() found.Played, 5000))
    End Sub

    <Fact>
    Public Sub SaveLog_WritesOneLinePerFindSinceTheNewDig()
        Open()
        ' This find comes before the New Dig, so it must not appear in the log. The sand dig after
        ' the reset adds no line either.
        Dig(Squares(True)(0))
        Click("btnNewDig")
        Dig(Squares(True)(0))
        Dig(Squares(False)(0))
        ' Setting logFile makes CloseBoxes type this path into the save dialog and press Save.
        logFile = Path.Combine(Path.GetDirectoryName(saveFile), "log.txt")
        Click("btnSaveLog")
        Assert.StartsWith("Found a ", File.ReadAllLines(logFile).Single())
        ' With logFile Nothing the dialog is cancelled, and no second message may appear.
        logFile = Nothing
        Click("btnSaveLog")
        Assert.Equal({"Log saved!"}, messages)
    End Sub

    <Fact>
    Public Sub GiveAHint_FramesASquareAndTellsTheDistance_ThreeTimes()
        Open()
        Dim hidden = Squares(True)
        Dim pictures As New List(Of Bitmap)
        ' The panel is painted while each hint box is still open, so the red frame is captured
        ' before the box closes.
        whileOpen = Sub() pictures.Add(Paint())
        ' The fourth click finds no hints left, so it adds a fourth message and a fourth picture.
        Click("btnHint", 4)
        For i = 0 To 2
            Dim hint = Regex.Match(messages(i), "From \((\d+),(\d+)\), the nearest hidden treasure is about (\d+) blocks away!")
            Dim x = CInt(hint.Groups(1).Value), y = CInt(hint.Groups(2).Value)
            ' The expected distance is the Euclidean distance to the closest hidden treasure,
            ' rounded by CInt: from (2,3) to (5,7) it is Sqrt(9+16) = 5.
            Assert.Equal(hidden.Min(Function(t) CInt(Math.Sqrt((t.X - x) ^ 2 + (t.Y - y) ^ 2))), CInt(hint.Groups(3).Value))
            Assert.Equal(Color.Red.ToArgb(), pictures(i).GetPixel(x * 48 + 1, y * 48 + 24).ToArgb())
        Next
        Assert.Equal("You've used all your hints!", messages(3))
    End Sub

    <Fact>
    Public Sub GiveAHint_WithNoTreasureHidden_SaysSo()
        Open()
        ' Play cannot reach this: uncovering the last treasure starts the next level.
        Dim revealed As Boolean(,) = Field("revealed")
        Squares(True).ForEach(Sub(t) revealed(t.X, t.Y) = True)
        Click("btnHint")
        Assert.Equal({"No more hidden treasures!"}, messages)
    End Sub

    <Fact>
    Public Sub SaveProgress_WritesLevelAndScore()
        Open()
        Dim treasure = Squares(True)(0)
        Dig(treasure)
        Click("btnManualSave")
        Assert.Equal($"{{""Level"":1,""Score"":{Points(treasure)}}}", File.ReadAllText(saveFile))
        Assert.Equal({"Progress saved!"}, messages)
    End Sub

    Private Sub Open(Optional save As String = Nothing)
        ' The save is written before the form is built, because the form reads it while it loads.
        If save IsNot Nothing Then File.WriteAllText(saveFile, save)
        ' The ticker starts before the form exists, so a box opened during load, such as the
        ' corrupted-save one, is closed too.
        ticker = New Timer With {.Interval = 50}
        AddHandler ticker.Tick, AddressOf CloseBoxes
        ticker.Start()
        form = New Form1()
        form.Show()
    End Sub

    Private Function Field(name As String) As Object
        ' A wrong name yields Nothing from GetField and fails on GetValue.
        Return GetType(Form1).GetField(name, Hidden).GetValue(form)
    End Function

    Private Function Text(name As String) As String
        Return CType(Field(name), Control).Text
    End Function

    Private Sub Click(button As String, Optional times As Integer = 1)
        For i = 1 To times
            ' PerformClick raises Click only when the button can be selected, so a disabled or
            ' hidden button does nothing here.
            CType(Field(button), Button).PerformClick()
        Next
    End Sub

    ''' <summary>A left click in the middle of a square of the sand panel.</summary>
    Private Sub Dig(square As Point)
        ' The click lands in the centre of the square: with a side of 48, square (2,3) is clicked
        ' at (120,168).
        Dim side = CInt(Field("cellSize"))
        ' Invoking the protected OnMouseClick raises the panel's MouseClick handlers directly,
        ' with no real mouse input and no hit testing.
        GetType(Control).GetMethod("OnMouseClick", Hidden).Invoke(Field("pnlSandbox"),
            {New MouseEventArgs(MouseButtons.Left, 1, square.X * side + side \ 2, square.Y * side + side \ 2, 0)})
    End Sub

    Private Function Points(square As Point) As Integer
        ' Each cell is of a private type with a public Points field, and a value above 0 marks a
        ' treasure.
        Dim cell = CType(Field("treasures"), Array).GetValue(square.X, square.Y)
        Return CInt(cell.GetType().GetField("Points").GetValue(cell))
    End Function

    ''' <summary>The squares that hold a treasure, or with False those that hold none.</summary>
    Private Function Squares(treasure As Boolean) As List(Of Point)
        ' The board is taken as square, so its first dimension gives the number of columns and
        ' rows alike.
        Dim side = CType(Field("treasures"), Array).GetLength(0)
        ' Columns form the outer loop, so the order is (0,0), (0,1) … and then (1,0).
        Return (From c In Enumerable.Range(0, side), r In Enumerable.Range(0, side)
                Let square = New Point(c, r) Where (Points(square) > 0) = treasure Select square).ToList()
    End Function

    Private Function Paint() As Bitmap
        Dim panel = CType(Field("pnlSandbox"), Control)
        Dim picture As New Bitmap(panel.Width, panel.Height)
        Using g = Graphics.FromImage(picture)
            ' The panel's paint handlers are called with a Graphics on the bitmap, so the picture
            ' needs no screen capture.
            GetType(Control).GetMethod("OnPaint", Hidden).Invoke(panel, {New PaintEventArgs(g, panel.ClientRectangle)})
        End Using
        Return picture
    End Function

    Private Sub Pump(milliseconds As Integer)
        Dim stopAt = Date.Now.AddMilliseconds(milliseconds)
        While Date.Now < stopAt
            ' DoEvents runs pending ticks of the form's clock and of the box-closing ticker while
            ' the test waits.
            Application.DoEvents()
            Threading.Thread.Sleep(20)
        End While
    End Sub

    Private Sub CloseBoxes(sender As Object, e As EventArgs)
        ' The forms are copied to a list first, because closing a box changes OpenForms during the
        ' loop.
        For Each box In Application.OpenForms.OfType(Of Form)().Where(Function(f) f.Visible AndAlso TypeOf f IsNot Form1).ToList()
            ' Message boxes are recognised by this private field, and any other open form is
            ' treated as the log's save dialog.
            Dim message = box.GetType().GetField("msgbox_text", Hidden)
            If message IsNot Nothing Then
                messages.Add(CStr(message.GetValue(box)))
                ' whileOpen runs after the text is recorded and before the box closes.
                whileOpen?.Invoke()
                box.Close()
            Else
                Dim controls = AllControls(box)
                ' The file-name box is the combo box the form prefills with a dig-log- name. First
                ' throws if that box or the wanted button is absent.
                If logFile IsNot Nothing Then controls.OfType(Of ComboBox)().First(Function(c) c.Text.StartsWith("dig-log-")).Text = logFile
                controls.OfType(Of Button)().First(Function(b) b.Text = If(logFile Is Nothing, "Cancel", "Save")).PerformClick()
            End If
        Next
    End Sub

    Private Function AllControls(parent As Control) As List(Of Control)
        ' Flattens the control tree depth first, placing each control before its descendants.
        Return parent.Controls.Cast(Of Control)().SelectMany(Function(c) AllControls(c).Prepend(c)).ToList()
    End Function

    Private Class PlayedStream
        Inherits MemoryStream
        Public Played As Boolean

        Public Sub New(wav As Byte())
            MyBase.New(wav)
        End Sub

        Public Overrides Function Read(buffer() As Byte, offset As Integer, count As Integer) As Integer
            ' This is set on any read, so it turns True as soon as the player starts reading the
            ' sound.
            Played = True
            Return MyBase.Read(buffer, offset, count)
        End Function
    End Class

End Class
