''' <summary>
''' Each test runs out/RMSanity.exe under Mono as its users do, on a database that the stand-in in
''' stubs/ writes, and answers its two file dialogs with xdotool. All dialogs share one display, so
''' the tests stay in this one class, which runs them one at a time.
''' </summary>
Public Class SanityTests
  Private ReadOnly Folder As String = Directory.CreateTempSubdirectory().FullName & "/"
  Private ReadOnly Database As String = Folder & "tree.rmgc"
  Private ReadOnly Logfile As String = Folder & "sanity.log"

  Private Shared Function Xdotool(ParamArray args As String()) As Boolean
    Using p = Process.Start(New ProcessStartInfo("xdotool", args) With {.RedirectStandardOutput = True})
      Assert.True(p.WaitForExit(30000), "xdotool " & String.Join(" ", args))
      Return p.ExitCode = 0
    End Using
  End Function

  ''' <summary>
  ''' Answers the dialog of that title with the path, or cancels it when the path is Nothing.
  ''' </summary>
  Private Shared Sub Answer(title As String, path As String)
    ' The search fails when a window closes while it looks, and then looks again. Keys sent before
    ' the dialog shows are lost, so it waits until the dialog is visible.
    Assert.True(Enumerable.Range(0, 10).Any(Function(i) Xdotool("search", "--sync", "--onlyvisible", "--name", title)), "no dialog " & title)
    If path Is Nothing Then
      Xdotool("key", "Escape")
    Else
      Xdotool("key", "ctrl+a")
      Xdotool("type", path)
      Xdotool("key", "Return")
    End If
  End Sub

  ''' <summary>
  ''' Runs the program, picks the database (cancels when it is Nothing), then names the log unless
  ''' cancelLog, and returns what the program wrote to the console.
  ''' </summary>
  Private Function Run(rmgc As String, Optional cancelLog As Boolean = False) As String
    Dim psi As New ProcessStartInfo("mono", Path.GetFullPath(Path.Combine(AppContext.BaseDirectory, "../../../../out/RMSanity.exe"))) With {
      .RedirectStandardInput = True, .RedirectStandardOutput = True}
    psi.Environment("HOME") = Directory.CreateDirectory(Folder & "home").FullName
    Using p = Process.Start(psi)
      Try
        Dim output = p.StandardOutput.ReadToEndAsync()
        p.StandardInput.WriteLine()
        Answer("RootsMagic Database", rmgc)
        If rmgc IsNot Nothing Then Answer("Sanity Test Logfile", If(cancelLog, Nothing, Logfile))
        Assert.True(p.WaitForExit(60000), "the program did not end")
        Return output.Result
      Finally
        If Not p.HasExited Then p.Kill(True)
      End Try
    End Using
  End Function

  ''' <summary>
  ''' The message part of each log line, after its timestamp and tab.
  ''' </summary>
  Private Shared Function Messages(lines As IEnumerable(Of String)) As String()
    Return lines.Select(Function(l) l.Substring(l.IndexOf(vbTab) + 1)).ToArray()
  End Function

  ''' <summary>
  ''' Runs the program on the database and checks that the log holds these lines of the check that
  ''' found something, from its count on, and then ends.
  ''' </summary>
  Private Sub AssertEarlyExit(ParamArray expected As String())
    Run(Database)
    Dim found = Messages(File.ReadAllLines(Logfile))
    Assert.Equal(expected.Concat({"Early exit pending.", "Close logfile."}), found.SkipWhile(Function(m) m <> expected(0)))
  End Sub

  ''' <summary>
  ''' A media row of a file that exists.
  ''' </summary>
  Private Function Media(id As Integer, name As String) As Object()
    File.WriteAllText(Folder & name, "")
    Return {"MultimediaTable", id, Folder, name}
  End Function

  <Fact>
  Public Sub CleanDatabasePassesEveryCheck()
    File.WriteAllText(Logfile, "an earlier run")
    RootsMagic.Create(Database)
    Dim shown = Run(Database).Split(Environment.NewLine, StringSplitOptions.RemoveEmptyEntries)
    Dim lines = File.ReadAllLines(Logfile)
    Dim logged = Messages(lines)
    Assert.Equal(7, logged.Count(Function(m) m.EndsWith(" count = 0.")))
    Assert.Equal({"RM4 maintenance completed.", "Close logfile."}, logged.TakeLast(2))
    Assert.All(lines, Sub(l) Assert.True(Date.TryParse(l.Split(vbTab)(0), New Date), l))
    Assert.Equal(logged, Messages(shown))
    Assert.DoesNotContain("an earlier run", lines)
  End Sub

  <Fact>
  Public Sub BrokenMediaLinks()
    RootsMagic.Create(Database, {"MultimediaTable", 1, Folder, "lost.jpg"}, Media(2, "found.jpg"), {"MultimediaTable", 3, Folder, "gone.png"},
                      {"MediaLinkTable", 1}, {"MediaLinkTable", 2}, {"MediaLinkTable", 3})
    AssertEarlyExit("Broken media links count = 2.", Folder & "lost.jpg", Folder & "gone.png", "Find broken media links step complete.")
  End Sub

  <Fact>
  Public Sub NonPrivatizedSsnsInAnyLetterCase()
    RootsMagic.Create(Database, {"FactTypeTable", 3, "SOC SEC NO"},
                      {"EventTable", 3, 3, 11, 0, 0, 0}, {"EventTable", 4, 3, 12, 0, 0, 1}, {"EventTable", 5, 3, 13, 0, 0, 0})
    AssertEarlyExit("Non-privatized SSN count = 2.", "I11", "I13", "Find non-privatized SSNs step completed.")
  End Sub

  <Fact>
  Public Sub OrphanedPlaceDetails()
    RootsMagic.Create(Database, {"PlaceTable", 3, 2, "Chapel", 99}, {"PlaceTable", 4, 2, "Cemetery", 98})
    AssertEarlyExit("Orphaned place details count = 2.", "3" & vbTab & "2" & vbTab & "Chapel", "4" & vbTab & "2" & vbTab & "Cemetery",
                    "Find orphaned place details step completed.")
  End Sub

  <Fact>
  Public Sub UnusedPlaceDetails()
    RootsMagic.Create(Database, {"PlaceTable", 3, 2, "Chapel", 1}, {"PlaceTable", 4, 2, "Cemetery", 1})
    AssertEarlyExit("Unused place details count = 2.", "3" & vbTab & "Chapel", "4" & vbTab & "Cemetery", "Find unused place details step completed.")
  End Sub

  <Fact>
  Public Sub UnusedPlaces()
    RootsMagic.Create(Database, {"PlaceTable", 3, 0, "Boston", 0}, {"PlaceTable", 4, 0, "Salem", 0})
    AssertEarlyExit("Unused places count = 2.", "3" & vbTab & "Boston", "4" & vbTab & "Salem", "Find unused places step completed.")
  End Sub

  <Fact>
  Public Sub UnusedMediaItems()
    RootsMagic.Create(Database, Media(1, "a.jpg"), Media(2, "b.jpg"), Media(3, "c.jpg"), {"MediaLinkTable", 2})
    AssertEarlyExit("Unused media items count = 2.", Folder & "a.jpg", Folder & "c.jpg", "Find unused media items step completed.")
  End Sub

  <Fact>
  Public Sub DuplicatedMediaItemsInAnyLetterCase()
    RootsMagic.Create(Database, Media(1, "a.jpg"), Media(2, "A.JPG"), Media(3, "b.jpg"), Media(4, "b.jpg"), Media(5, "c.jpg"),
                      {"MediaLinkTable", 1}, {"MediaLinkTable", 2}, {"MediaLinkTable", 3}, {"MediaLinkTable", 4}, {"MediaLinkTable", 5})
    AssertEarlyExit("Duplicated media items count = 2.", "2" & vbTab & Folder & vbTab & "a.jpg", "2" & vbTab & Folder & vbTab & "b.jpg",
                    "Find duplicated media items step completed.")
  End Sub

  <Theory, InlineData(False), InlineData(True)>
  Public Sub CancelWritesNoLog(atLog As Boolean)
    RootsMagic.Create(Database)
    Run(If(atLog, Database, Nothing), atLog)
    Assert.Empty(Directory.GetFiles(Folder, "*.log", SearchOption.AllDirectories))
  End Sub
End Class
