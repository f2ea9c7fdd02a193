''' <summary>
''' Drives MainForm as the program builds it: shown, clicked through its buttons, and read from its
''' controls and highscore.txt. Its message boxes are answered by AnswerBoxes.
''' </summary>
Public Class MainFormTests
    Implements IDisposable

    ''' <summary>
    ''' Lives next to the test executable. Open and Dispose both delete it, so no test sees a score
    ''' file left by another.
    ''' </summary>
    Private ReadOnly highScoreFile As String = Path.Combine(Application.StartupPath, "highscore.txt")
    ''' <summary>
    ''' Answers for message boxes, taken in queue order by the timer tick set up in AnswerBoxes.
    ''' </summary>
    Private ReadOnly pending As New Queue(Of DialogResult)
    ''' <summary>
    ''' Created on the first AnswerBoxes call and kept for the rest of the test.
    ''' </summary>
    Private boxTimer As Timer
    ' Captions of the message boxes answered so far, in order.
    Private ReadOnly boxes As New List(Of String)
    Private form As MainForm

    ' Writes highscore.txt when stored is given, then opens the game window.
    Private Sub Open(Optional stored As String = Nothing)
        ' Deleting first means a Nothing argument really starts with no file rather than a
        ' leftover one.
        If File.Exists(highScoreFile) Then File.Delete(highScoreFile)
        If stored IsNot Nothing Then File.WriteAllText(highScoreFile, stored)
        form = New MainForm()
        form.Show()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        boxTimer?.Dispose()
        form?.Dispose()
        If File.Exists(highScoreFile) Then File.Delete(highScoreFile)
    End Sub

    Private Function Find(Of T As Control)(textStart As String) As T
        ' Only the form's top-level controls are searched, and the match is on a text prefix. So
        ' "Score:" does not match "High Score: 0". First throws when nothing matches, which fails
        ' the test at once.
        Return form.Controls.OfType(Of T)().First(Function(c) c.Text.StartsWith(textStart))
    End Function

    Private Function Label(textStart As String) As String
        Return Find(Of Label)(textStart).Text
    End Function

    Private Function Story() As String
        ' The story label is found by its single border, not its text, because its text changes
        ' every round and can be empty.
        Return form.Controls.OfType(Of Label)().First(Function(l) l.BorderStyle = BorderStyle.FixedSingle).Text
    End Function

    Private Sub Click(text As String)
        ' PerformClick runs the handler on the test thread. A message box it opens blocks here
        ' until AnswerBoxes' timer closes it from inside the box's own message loop.
        Find(Of Button)(text).PerformClick()
    End Sub

    Private Sub StartGame(difficulty As String)
        ' Single also checks that the form has exactly one combo box.
        form.Controls.OfType(Of ComboBox)().Single().SelectedItem = difficulty
        Click("Start Game")
    End Sub

    ' The claim on screen, read from the form's own list, serves as the answer key.
    Private Function Claim() As Object
        ' Reads the private "stories" list and "currentIndex" by reflection. The claim comes back
        ' as Object, so IsTrue, Text and Exaggeration are resolved late.
        Dim flags = BindingFlags.NonPublic Or BindingFlags.Instance
        Dim stories As IList = GetType(MainForm).GetField("stories", flags).GetValue(form)
        Return stories(GetType(MainForm).GetField("currentIndex", flags).GetValue(form))
    End Function

    Private Sub Answer(correctly As Boolean)
        ' Picks the button matching the claim when correctly is True, and the other one when it is
        ' False. For example, IsTrue = True with correctly = False clicks "Lie".
        Click(If(Claim().IsTrue = correctly, "Truth", "Lie"))
    End Sub

    ' Answers the modal message boxes that the next clicks open, in order, noting their captions;
    ' a box that no answer was given for is cancelled, so a test never hangs on it.
    Private Sub AnswerBoxes(ParamArray results As DialogResult())
        results.ToList().ForEach(AddressOf pending.Enqueue)
        ' A single timer serves every call; later calls only add more answers to the queue.
        If boxTimer IsNot Nothing Then Return
        boxTimer = New Timer With {.Interval = 50}
        AddHandler boxTimer.Tick, Sub()
                                      ' A box is any visible window other than the game form whose
                                      ' DialogResult is still None. Setting it closes the modal
                                      ' box, so the next tick does not record the same box twice.
                                      Dim box = Application.OpenForms.Cast(Of Form)().FirstOrDefault(
                                          Function(f) f IsNot form AndAlso f.Visible AndAlso f.DialogResult = DialogResult.None)
                                      If box Is Nothing Then Return
                                      boxes.Add(box.Text)
                                      ' When the queue is empty the box gets Cancel, so an
                                      ' unexpected box never hangs the run.
                                      box.DialogResult = If(pending.Count > 0, pending.Dequeue(), DialogResult.Cancel)
                                  End Sub
        boxTimer.Start()
    End Sub

    ' Runs the form's timers until the condition holds or the seconds have passed.
    Private Function PumpUntil(condition As Func(Of Boolean), seconds As Double) As Boolean
        Dim deadline = DateTime.Now.AddSeconds(seconds)
        While DateTime.Now < deadline
            ' DoEvents lets the form's timer ticks and repaints run while this thread waits; the
            ' 20 ms sleep keeps the loop from spinning.
            Application.DoEvents()
            If condition() Then Return True
            Threading.Thread.Sleep(20)
        End While
        Return False
    End Function

    ''' <summary>
    ''' A missing file and unparsable text both show 0. A number followed by a line break still
    ''' reads as 42.
    ''' </summary>
    <Theory>
    <InlineData(Nothing, 0)>
    <InlineData("42" & vbCrLf, 42)>
    <InlineData("not a number", 0)>
    Public Sub StartShowsTitleDifficultiesAndStoredHighScore(stored As String, shown As Integer)
        Open(stored)
        Dim difficulties = form.Controls.OfType(Of ComboBox)().Single()
        Assert.Equal("Did Baron von Münchhausen Really Lie?", form.Text)
        Assert.Equal({"Easy", "Normal", "Hard"}, difficulties.Items.Cast(Of String)())
        Assert.Equal("Normal", difficulties.SelectedItem)
        Assert.Equal($"High Score: {shown}", Label("High Score:"))
    End Sub

    <Theory>
    <InlineData("Easy", 5)>
    <InlineData("Normal", 8)>
    <InlineData("Hard", 10)>
    Public Sub StartGameSetsRoundsByDifficultyAndLocksTheChoice(difficulty As String, rounds As Integer)
        Open()
        StartGame(difficulty)
        Assert.Equal($"Round: 1/{rounds}", Label("Round:"))
        Assert.Equal($"Difficulty: {difficulty}", Label("Difficulty:"))
        Assert.False(form.Controls.OfType(Of ComboBox)().Single().Enabled)
        Assert.False(Find(Of Button)("Start Game").Enabled)
    End Sub

    <Fact>
    Public Sub AnswerScoresTheDifficultysPointsOnlyWhenCorrect()
        Open()
        StartGame("Easy")
        Answer(True)
        Assert.EndsWith("Correct!", Story())
        ' One correct Easy answer is worth 12 points.
        Assert.Equal("Score: 12", Label("Score:"))
        Assert.False(Find(Of Button)("Truth").Enabled)
        Assert.False(Find(Of Button)("Lie").Enabled)
        Assert.True(Find(Of Button)("Next").Enabled)
        Assert.True(PumpUntil(Function() form.BackColor = Color.LightGoldenrodYellow, 2))

        Click("Next")
        Answer(False)
        Assert.EndsWith("Not quite — that's " & If(Claim().IsTrue, "actually more true than it sounds.", "mostly a tall tale."), Story())
        Assert.Equal("Score: 12", Label("Score:"))
        ' Answered while the first flash still ran, the form still ends in its own colour.
        PumpUntil(Function() False, 4.5)
        Assert.Equal(SystemColors.Control, form.BackColor)
    End Sub

    <Fact>
    Public Sub NextShowsANewClaimEachRoundWithItsRating()
        Open()
        StartGame("Hard")
        Dim shown As New List(Of String)
        For round = 1 To 10
            Assert.Equal($"Round: {round}/10", Label("Round:"))
            Assert.Equal(Claim().Exaggeration, form.Controls.OfType(Of ProgressBar)().Single().Value)
            shown.Add(Claim().Text)
            Assert.StartsWith(Claim().Text, Story())
            Answer(True)
            ' Next is not clicked after round 10, since that would end the game and open a Result
            ' box that nothing answers.
            If round < 10 Then Click("Next")
        Next
        ' Ten distinct texts mean no claim repeats within a game.
        Assert.Equal(10, shown.Distinct().Count())
    End Sub

    <Fact>
    Public Sub EndOfGameSavesOnlyAHigherScoreAndAsksToPlayAgain()
        Open("12")
        StartGame("Easy")
        ' Yes answers the first game's Result box and starts a new game. No answers the second.
        AnswerBoxes(DialogResult.Yes, DialogResult.No)
        For round = 1 To 5
            Answer(True)
            Click("Next")
        Next
        Assert.Equal({"Result"}, boxes)
        ' Five correct Easy answers give 5 × 12 = 60, which beats the stored 12. The file holds
        ' just the digits.
        Assert.Equal("60", File.ReadAllText(highScoreFile))
        Assert.Equal("High Score: 60", Label("High Score:"))
        Assert.Equal("Round: 1/5", Label("Round:"))
        Assert.Equal("Score: 0", Label("Score:"))

        ' A tie is not saved, so the removed file stays away; No closes the window.
        File.Delete(highScoreFile)
        For round = 1 To 5
            Answer(True)
            Click("Next")
        Next
        Assert.Equal({"Result", "Result"}, boxes)
        Assert.False(File.Exists(highScoreFile))
        Assert.False(form.Visible)
    End Sub

    <Fact>
    Public Sub ResetHighScoreAsksFirstAndClearsItOnYes()
        Open("30")
        ' Declining the confirmation keeps the stored 30.
        AnswerBoxes(DialogResult.No)
        Click("Reset High Score")
        Assert.Equal({"Confirm Reset"}, boxes)
        Assert.Equal("High Score: 30", Label("High Score:"))

        ' Yes confirms, and OK dismisses the "Reset" notice that follows.
        AnswerBoxes(DialogResult.Yes, DialogResult.OK)
        Click("Reset High Score")
        Assert.Equal({"Confirm Reset", "Confirm Reset", "Reset"}, boxes)
        Assert.Equal("High Score: 0", Label("High Score:"))
        Assert.Equal("0", File.ReadAllText(highScoreFile))

        ' With nothing to lose it does not ask.
        AnswerBoxes(DialogResult.OK)
        Click("Reset High Score")
        Assert.Equal("Reset", boxes.Last())
        Assert.Equal(4, boxes.Count)
    End Sub

    <Fact>
    Public Sub AnswerBeforeAGameStartsIsIgnored()
        Open()
        ' Clicked before Start Game, Truth changes neither score nor story, and Next stays
        ' disabled.
        Click("Truth")
        Assert.Equal("Score: 0", Label("Score:"))
        Assert.Equal("", Story())
        Assert.False(Find(Of Button)("Next").Enabled)
    End Sub
End Class
