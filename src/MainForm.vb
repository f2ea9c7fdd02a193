Imports System.IO

Public Class MainForm
    Inherits Form

    ' === UI controls ===
    Private lblTitle As Label
    Private lblStory As Label
    Private btnTruth As Button
    Private btnLie As Button
    Private btnNext As Button
    Private btnResetHighScore As Button
    Private lblRound As Label
    Private lblScore As Label
    Private lblHighScore As Label
    Private progMeter As ProgressBar
    Private tmrFlip As Timer
    Private flipHandler As EventHandler

    ' === Story data ===
    Private Class StoryEntry
        Public Property Text As String
        Public Property IsTrue As Boolean
        Public Property Exaggeration As Integer ' 0..100

        Public Sub New(t As String, truth As Boolean, exaggeration As Integer)
            Text = t
            IsTrue = truth
            ' Clamps the rating to the progress bar's 0..100 range, so 120 becomes 100 and -5
            ' becomes 0.
            Me.Exaggeration = Math.Max(0, Math.Min(100, exaggeration))
        End Sub
    End Class

    Private rnd As New Random()
    ''' <summary>
    ''' -1 means no story has been shown yet, and AnswerClicked ignores clicks until a round sets
    ''' it.
    ''' </summary>
    Private currentIndex As Integer = -1
    ''' <summary>
    ''' Starts equal to the Normal setting, which matches the default difficulty.
    ''' </summary>
    Private rounds As Integer = 8
    Private roundNumber As Integer = 0
    Private score As Integer = 0

    Private stories As List(Of StoryEntry)
    ''' <summary>
    ''' Holds the story indices already shown in the current game and is cleared by StartNewGame.
    ''' </summary>
    Private usedIndices As New HashSet(Of Integer)()

    ' High score persistence
    Private highScoreFile As String = Path.Combine(Application.StartupPath, "highscore.txt")
    Private highScore As Integer = 0

    Private lblDifficultyDisplay As Label
    Private cmbDifficulty As ComboBox
    Private btnStartGame As Button

    Private scorePerCorrect As Integer = 10
    ''' <summary>
    ''' Must match one of the combo box items exactly, because it is assigned to SelectedItem.
    ''' </summary>
    Private difficulty As String = "Normal" ' default

    ' == Constructor Method ==
    ' Purpose : Sets up the main form, initializes UI controls, loads stories,
    '           loads the current high score, and updates difficulty display.
    ' Inputs  : None
    ' Outputs : None (but configures form components and displays state)
    Public Sub New()
        Me.Text = "Did Baron von Münchhausen Really Lie?"
        Me.Size = New Size(800, 560)
        Me.StartPosition = FormStartPosition.CenterScreen
        Me.FormBorderStyle = FormBorderStyle.FixedSingle
        Me.MaximizeBox = False

        InitializeComponents()
        LoadStories()
        LoadHighScore()
        UpdateDifficultyDisplay()

    End Sub

    ' == InitializeComponents Method ==
    ' Purpose : Creates and configures all UI elements, including buttons, labels, timers,
    '           and difficulty selector. Sets up event handlers and layout.
    ' Inputs  : None
    ' Outputs : None (initializes UI state and layout)
    Private Sub InitializeComponents()
        ' Title
        lblTitle = New Label() With {
            .Text = "Did Baron von Münchhausen really lie?",
            .Font = New Font("Georgia", 18, FontStyle.Bold),
            .AutoSize = False,
            .TextAlign = ContentAlignment.MiddleCenter,
            .Dock = DockStyle.Top,
            .Height = 60
        }
        Me.Controls.Add(lblTitle)

        ' Story display
        lblStory = New Label() With {
            .Font = New Font("Segoe UI", 12),
            .AutoSize = False,
            .Size = New Size(740, 220),
            .Location = New Point(30, 94),
            .BorderStyle = BorderStyle.FixedSingle,
            .TextAlign = ContentAlignment.TopLeft
        }
        Me.Controls.Add(lblStory)

        ' --- Difficulty ComboBox ---
        cmbDifficulty = New ComboBox() With {
            .Font = New Font("Segoe UI", 10, FontStyle.Regular),
            .Location = New Point(30, 62),
            .Size = New Size(120, 25),
            .DropDownStyle = ComboBoxStyle.DropDownList
        }
        cmbDifficulty.Items.AddRange(New String() {"Easy", "Normal", "Hard"})
        cmbDifficulty.SelectedItem = difficulty
        Me.Controls.Add(cmbDifficulty)

        ' --- Start Game Button ---
        btnStartGame = New Button() With {
            .Text = "Start Game",
            .Font = New Font("Segoe UI", 10, FontStyle.Bold),
            .Size = New Size(120, 30),
            .Location = New Point(160, 60)
        }
        AddHandler btnStartGame.Click, AddressOf BtnStartGame_Click
        Me.Controls.Add(btnStartGame)

        ' Buttons
        btnTruth = New Button() With {
            .Text = "Truth",
            .Font = New Font("Segoe UI", 12, FontStyle.Bold),
            .Size = New Size(120, 40),
            .Location = New Point(160, 320)
        }
        AddHandler btnTruth.Click, AddressOf AnswerClicked
        Me.Controls.Add(btnTruth)

        btnLie = New Button() With {
            .Text = "Lie",
            .Font = New Font("Segoe UI", 12, FontStyle.Bold),
            .Size = New Size(120, 40),
            .Location = New Point(320, 320)
        }
        AddHandler btnLie.Click, AddressOf AnswerClicked
        Me.Controls.Add(btnLie)

        btnNext = New Button() With {
            .Text = "Next →",
            .Font = New Font("Segoe UI", 10, FontStyle.Regular),
            .Size = New Size(90, 35),
            .Location = New Point(660, 420),
            .Enabled = False
        }
        AddHandler btnNext.Click, AddressOf BtnNext_Click
        Me.Controls.Add(btnNext)

        btnResetHighScore = New Button() With {
            .Text = "Reset High Score",
            .Font = New Font("Segoe UI", 9, FontStyle.Regular),
            .Size = New Size(150, 30),
            .Location = New Point(620, 360)
        }
        AddHandler btnResetHighScore.Click, AddressOf BtnResetHighScore_Click
        Me.Controls.Add(btnResetHighScore)

        ' Info labels
        lblRound = New Label() With {
            .Text = "Round: 0/0",
            .Font = New Font("Segoe UI", 10),
            .AutoSize = True,
            .Location = New Point(30, 330)
        }
        Me.Controls.Add(lblRound)

        lblScore = New Label() With {
            .Text = "Score: 0",
            .Font = New Font("Segoe UI", 10),
            .AutoSize = True,
            .Location = New Point(30, 360)
        }
        Me.Controls.Add(lblScore)

        lblHighScore = New Label() With {
            .Text = "High Score: 0",
            .Font = New Font("Segoe UI", 10, FontStyle.Italic),
            .AutoSize = True,
            .Location = New Point(30, 380)
        }
        Me.Controls.Add(lblHighScore)

        lblDifficultyDisplay = New Label() With {
               .Text = $"Difficulty: {difficulty}",
               .Font = New Font("Segoe UI", 10, FontStyle.Italic),
               .AutoSize = True,
               .Location = New Point(30, 400)
        }
        Me.Controls.Add(lblDifficultyDisplay)

        ' Progress meter
        progMeter = New ProgressBar() With {
            .Minimum = 0,
            .Maximum = 100,
            .Value = 0,
            .Size = New Size(560, 22),
            .Location = New Point(30, 430)
        }
        Me.Controls.Add(progMeter)

        ' Timer
        tmrFlip = New Timer() With {
            .Interval = 800
        }

        ' Helper label for instructions
        Dim lblHint As New Label() With {
            .Text = "Click 'Truth' if you think the claim could be factual; click 'Lie' if it's fanciful/exaggerated.",
            .Font = New Font("Segoe UI", 9, FontStyle.Italic),
            .AutoSize = False,
            .Size = New Size(720, 30),
            .Location = New Point(30, 480)
        }
        Me.Controls.Add(lblHint)
    End Sub

    ' == LoadStories Method ==
    ' Purpose : Loads the predefined list of Baron Münchhausen-style story entries
    '           into the internal story collection. Each entry includes the text,
    '           truth value, and an exaggeration rating.
    ' Inputs  : None
    ' Outputs : None (stores stories into the 'stories' list)
    Private Sub LoadStories()
        ' With 18 entries and at most 10 rounds, no story repeats within a game.
        stories = New List(Of StoryEntry) From {
            New StoryEntry("Baron von Münchhausen rode on a cannonball across the sky and claimed he saw entire countries below.", False, 95),
            New StoryEntry("He once pulled himself out of a swamp by grabbing his own hair and standing upright.", False, 90),
            New StoryEntry("Hieronymus Karl Friedrich von Münchhausen was a real German nobleman whose tall tales inspired stories.", True, 10),
            New StoryEntry("He claimed to have captured an enemy army single-handedly using only his cane and wit.", False, 85),
            New StoryEntry("A tale says he rode a whale for a short distance while holding a teacup.", False, 88),
            New StoryEntry("He told a story about finding a diamond the size of an apple in a goose's crop.", False, 80),
            New StoryEntry("Some accounts say his stories were humorous satire of the brave-soldier boasting of his era (true).", True, 20),
            New StoryEntry("He insisted he once flew to the moon on a windswept feather.", False, 98),
            New StoryEntry("He convinced a whole village he had seen a dragon, and they later put on a play about it.", False, 75),
            New StoryEntry("He fought a duel against a mirror because he disliked his reflection.", False, 93),
            New StoryEntry("Münchhausen's stories were deliberately absurd to mock 'heroic' memoirs of the time.", True, 15),
            New StoryEntry("He claimed he could stop a raging river by politely asking it to wait.", False, 96),
            New StoryEntry("He once claimed his horse was cut in half during a battle and survived long enough to finish the charge.", False, 88),
            New StoryEntry("He supposedly used a pack of wolves as sled dogs after they ate his horses.", False, 92),
            New StoryEntry("Historically, Münchhausen genuinely served in the Russian army before retiring to Germany.", True, 15),
            New StoryEntry("He once said he caught a bullet with his teeth during a duel.", False, 97),
            New StoryEntry("He described an adventure where he tied his horse to a church steeple, mistaking it for a tree buried in snow.", False, 89),
            New StoryEntry("The character became a symbol of exaggeration and tall tales in European folklore.", True, 25)
        }
    End Sub

    ' == LoadHighScore Method ==
    ' Purpose : Attempts to load the stored high score from disk. If unavailable or invalid,
    '           defaults to 0.
    ' Inputs  : None
    ' Outputs : Updates 'highScore' variable and displays it in the UI (lblHighScore)
    Private Sub LoadHighScore()
        If File.Exists(highScoreFile) Then
            ' Trim drops a trailing newline or spaces, so a hand-edited file still parses.
            Dim content = File.ReadAllText(highScoreFile).Trim()
            ' On unparsable content TryParse sets highScore to 0, so a corrupt file counts as no
            ' high score.
            Integer.TryParse(content, highScore)
        Else
            highScore = 0
        End If
        lblHighScore.Text = $"High Score: {highScore}"
    End Sub

    ' == SaveHighScore Method ==
    ' Purpose : Attempts to save the current high score to disk.
    ' Inputs  : None
    ' Outputs : Writes current 'highScore' to highscore.txt file
    Private Sub SaveHighScore()
        Try
            ' Write failures leave the in-memory value in place, so it lasts only for this
            ' session.
            File.WriteAllText(highScoreFile, highScore.ToString())
        Catch ex As Exception
            ' ignore save errors
        End Try
    End Sub

    ' == BtnResetHighScore_Click Method (Event) ==
    ' Purpose : Handles the click event for the "Reset High Score" button.
    '           Prompts the user for confirmation if a high score exists, then resets the score to 0
    '           and updates the UI and data file.
    ' Inputs  : Standard event arguments (sender As Object, e As EventArgs)
    ' Outputs : Clears high score from memory, file, and UI
    Private Sub BtnResetHighScore_Click(sender As Object, e As EventArgs)
        ' A zero score is reset without asking, since there is nothing to lose.
        If highScore > 0 Then
            Dim result = MessageBox.Show("Are you sure you want to reset the high score?",
            "Confirm Reset",
            MessageBoxButtons.YesNo,
            MessageBoxIcon.Warning)

            If result <> DialogResult.Yes Then Exit Sub
        End If

        highScore = 0
        SaveHighScore()
        lblHighScore.Text = "High Score: 0"

        ' Create the file if it does not exist yet
        If Not File.Exists(highScoreFile) Then
            ' This runs only when the earlier save left no file behind.
            Try
                File.WriteAllText(highScoreFile, "0")
            Catch ex As Exception
                ' ignore save errors
            End Try
        End If

        MessageBox.Show("High score reset successfully!",
        "Reset",
        MessageBoxButtons.OK,
        MessageBoxIcon.Information)
    End Sub

    ' == StartNewGame Method ==
    ' Purpose : Initializes all values for a fresh game session. Resets the score,
    '           round number, and progress bar. Also resets story tracking.
    ' Inputs  : None
    ' Outputs : Resets all gameplay state to defaults and begins the first round
    Private Sub StartNewGame()
        roundNumber = 0
        score = 0
        usedIndices.Clear()
        lblScore.Text = "Score: 0"
        lblHighScore.Text = $"High Score: {highScore}"
        btnNext.Enabled = False
        ' Cleared here, then nextRound sets the new story's rating.
        progMeter.Value = 0
        nextRound()
    End Sub

    ' == nextRound Method ==
    ' Purpose : Advances the game to the next story. Picks a random story that has not been shown
    '           yet, updates the UI accordingly, and enables response buttons.
    ' Inputs  : None
    ' Outputs : Updates 'currentIndex', UI elements (story, round info, progress bar),
    '           and resets user choice controls
    Private Sub nextRound()
        ' The counter is incremented before the check, so with 8 rounds the Next click after round
        ' 8 makes it 9 and ends the game.
        roundNumber += 1
        If roundNumber > rounds Then
            EndGame()
            Return
        End If

        lblRound.Text = $"Round: {roundNumber}/{rounds}"
        btnTruth.Enabled = True
        btnLie.Enabled = True
        btnNext.Enabled = False

        ' Determine available (not used) story indices
        Dim available = Enumerable.Range(0, stories.Count).Where(Function(i) Not usedIndices.Contains(i)).ToList()

        ' Safety fallback: if we ever run out (shouldn't happen given rounds <= stories.Count), reset used set
        If available.Count = 0 Then
            usedIndices.Clear()
            available = Enumerable.Range(0, stories.Count).ToList()
        End If

        ' rnd.Next(n) returns 0..n-1, so the pick is always a valid position in available.
        currentIndex = available(rnd.Next(available.Count))
        usedIndices.Add(currentIndex)

        Dim entry = stories(currentIndex)
        lblStory.Text = entry.Text & ControlChars.CrLf & ControlChars.CrLf & "(What do you think? Truth or Lie?)"
        ' This stays within Minimum/Maximum because Exaggeration is clamped to 0..100.
        progMeter.Value = entry.Exaggeration
    End Sub

    ' == AnswerClicked Method (Event) ==
    ' Purpose : Handles the player's true/false answer after reading a story.
    '           Evaluates correctness, updates the score and message, disables inputs,
    '           and starts a UI flicker timer for feedback.
    ' Inputs  : Standard click event arguments (sender As Object, e As EventArgs)
    '           Also accesses 'currentIndex' and 'stories' list
    ' Outputs : Modifies lblScore, lblStory, and UI state (buttons enabled/disabled)
    Private Sub AnswerClicked(sender As Object, e As EventArgs)
        If currentIndex < 0 Then Return

        ' Disabling both buttons stops a second click from scoring the same round twice.
        btnTruth.Enabled = False
        btnLie.Enabled = False

        ' Both buttons share this handler, so the sender's identity tells them apart.
        Dim playerSaysTrue As Boolean = (sender Is btnTruth)
        Dim correct = (playerSaysTrue = stories(currentIndex).IsTrue)

        If correct Then
            score += scorePerCorrect
            lblStory.Text &= ControlChars.CrLf & ControlChars.CrLf & "Correct!"
        Else
            lblStory.Text &= ControlChars.CrLf & ControlChars.CrLf &
                     "Not quite — that's " & If(stories(currentIndex).IsTrue, "actually more true than it sounds.", "mostly a tall tale.")
        End If

        lblScore.Text = $"Score: {score}"
        btnNext.Enabled = True

        Dim flickerCount = 0
        ' The handler is kept in a field so the lambda can refer to itself in RemoveHandler, and so
        ' an answer given while the last flash still runs ends that flash first.
        RemoveHandler tmrFlip.Tick, flipHandler
        flipHandler = Sub(s, ev)
                          flickerCount += 1
                          ' Odd ticks tint the form and even ticks restore it, giving two flashes
                          ' over 4 ticks of 800 ms (about 3.2 s).
                          If (flickerCount Mod 2 = 0) Then
                              Me.BackColor = SystemColors.Control
                          Else
                              Me.BackColor = Color.LightGoldenrodYellow
                          End If
                          If flickerCount >= 4 Then
                              tmrFlip.Stop()
                              ' Removing the handler keeps the next answer's handler from stacking
                              ' on this one.
                              RemoveHandler tmrFlip.Tick, flipHandler
                              Me.BackColor = SystemColors.Control
                          End If
                      End Sub
        AddHandler tmrFlip.Tick, flipHandler

        tmrFlip.Start()
    End Sub

    ' == BtnNext_Click Method (Event) ==
    ' Purpose : Handles clicking "Next" to move to the next round of the game.
    ' Inputs  : event arguments (sender As Object, e As EventArgs)
    ' Outputs : Calls nextRound()
    Private Sub BtnNext_Click(sender As Object, e As EventArgs)
        nextRound()
    End Sub

    ' == EndGame Method ==
    ' Purpose : Handles the end of the quiz session. Displays final score, updates the high score,
    '           and asks the user if they want to play again.
    ' Inputs  : None
    ' Outputs : Opens dialog boxes with result info, updates high score, starts new game or closes
    Private Sub EndGame()
        Dim verdictText As String = GetVerdict()
        ' The maximum is rounds * scorePerCorrect, the difficulty's points per correct answer;
        ' Normal gives 80.
        ' The high score shown is the value from before this game.
        Dim message = $"Game Over!{ControlChars.CrLf}Your score: {score} / {rounds * scorePerCorrect}{ControlChars.CrLf}{ControlChars.CrLf}Verdict: {verdictText}{ControlChars.CrLf}{ControlChars.CrLf}High score: {highScore}"

        ' Only a strictly higher score replaces and saves the record, so a tie leaves it
        ' unchanged.
        If score > highScore Then
            highScore = score
            SaveHighScore()
            message &= $"{ControlChars.CrLf}{ControlChars.CrLf}🎉 New High Score! 🎉"
        End If

        lblHighScore.Text = $"High Score: {highScore}"

        Dim dr = MessageBox.Show(message & ControlChars.CrLf & ControlChars.CrLf & "Play again?",
                         "Result", MessageBoxButtons.YesNo, MessageBoxIcon.Information)

        If dr = DialogResult.Yes Then
            ' The difficulty controls stay disabled, so the new game reuses the current rounds
            ' setting.
            StartNewGame()
        Else
            Me.Close()
        End If
    End Sub

    ' == GetVerdict Method ==
    ' Purpose : Generates a thematic response to the player's final score as a ritual
    '           judgment of how they treated the Baron’s statements.
    ' Inputs  : None (uses 'score', 'rounds' and 'scorePerCorrect' variables)
    ' Outputs : Returns a string reacting to the player's level of skepticism
    Private Function GetVerdict() As String
        ' The / operator divides as floating point. For example, 6 correct out of 8 on Normal gives
        ' 60 / 80 = 0.75, which falls in the middle verdict.
        Dim normalizedScore As Double = score / (rounds * scorePerCorrect)

        ' The bands are 0.8 and above, 0.5 up to 0.8, and below 0.5.
        If normalizedScore >= 0.8 Then
            Return "You judged him strictly — most of his famous claims are indeed tall tales or playful exaggerations."
        ElseIf normalizedScore >= 0.5 Then
            Return "You gave the Baron the benefit of the doubt sometimes — his stories mix real elements, satire, and wild invention."
        Else
            Return "You were generous — you think many of the Baron's yarns could be true. It's probably because his stories are so vivid!"
        End If
    End Function

    ' == UpdateDifficultyDisplay Method ==
    ' Purpose : Updates the label that shows the current difficulty level.
    ' Inputs  : None (uses 'difficulty' variable)
    ' Outputs : Modifies lblDifficultyDisplay UI element
    Private Sub UpdateDifficultyDisplay()
        lblDifficultyDisplay.Text = $"Difficulty: {difficulty}"
    End Sub

    ' == BtnStartGame_Click Method (Event) ==
    ' Purpose : Reads the difficulty selection and configures gameplay settings.
    '           Disables the selection controls once the game begins.
    ' Inputs  : Standard event arguments (sender As Object, e As EventArgs)
    ' Outputs : Sets 'difficulty', 'rounds', and 'scorePerCorrect' values, updates UI,
    '           and calls StartNewGame()
    Private Sub BtnStartGame_Click(sender As Object, e As EventArgs)
        ' SelectedItem starts as "Normal", and a DropDownList accepts only listed items, so it is
        ' never empty here.
        difficulty = cmbDifficulty.SelectedItem.ToString()

        ' There is no Case Else, because the combo box offers only these three values.
        Select Case difficulty
            Case "Easy"
                rounds = 5
                scorePerCorrect = 12
            Case "Normal"
                rounds = 8
                scorePerCorrect = 10
            Case "Hard"
                rounds = 10
                scorePerCorrect = 8
        End Select

        ' Disable choice controls after starting
        cmbDifficulty.Enabled = False
        ' Difficulty is locked for the rest of the session, including games restarted from
        ' EndGame.
        btnStartGame.Enabled = False

        UpdateDifficultyDisplay()
        StartNewGame()
    End Sub

End Class
