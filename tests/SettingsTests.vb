Imports Microsoft.Win32
Imports Zalrovan.Mos.Mos2016.Core
Imports Zalrovan.Mos.Word2016

''' <summary>
''' The settings workers, run as the example runs them, and Word's options read from the registry.
''' Every file and value touched is put back as it was.
''' </summary>
<Collection("UserSettings")>
Public Class SettingsTests

    ''' <summary>
    ''' The roaming application-data folder under which every live file these tests overwrite is
    ''' placed.
    ''' </summary>
    Private Shared ReadOnly Roaming As String = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData)

    ''' <summary>The worker's backups of the files, in both modes.</summary>
    Private Function Backups(worker As String, ParamArray names As String()) As IEnumerable(Of String)
        ' Backup paths sit under local application data. For example, worker "SettingsWorker5_4_3"
        ' with name "Sources.xml" yields two paths:
        ' ...\Zalrovan\Mos2016\Backup\SettingsWorker5_4_3\Sources.xml and the same under
        ' BackupWork.
        Dim root = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "Zalrovan", "Mos2016")
        Return From kind In {"Backup", "BackupWork"}, name In names Select Path.Combine(root, kind, worker, name)
    End Function

    ''' <summary>Runs the action, then puts each file back as it was (or removes it).</summary>
    Private Sub Keeping(files As IEnumerable(Of String), action As Action)
        ' The snapshot is taken before the action runs, and a missing file maps to Nothing.
        ' ToDictionary throws on a repeated path, so callers must pass each file once.
        Dim kept = files.ToDictionary(Function(f) f, Function(f) If(File.Exists(f), File.ReadAllBytes(f), Nothing))
        Try
            action()
        Finally
            For Each pair In kept
                ' Deleting first removes files the action created that did not exist before; files
                ' that did exist are then rewritten byte for byte.
                Remove(pair.Key)
                If pair.Value IsNot Nothing Then File.WriteAllBytes(pair.Key, pair.Value)
            Next
        End Try
    End Sub

    Private Sub Remove(file As String)
        If IO.File.Exists(file) Then IO.File.Delete(file)
    End Sub

    Private Sub WriteAll(files As String(), content As String)
        For Each f In files
            ' CreateDirectory also succeeds when the folder already exists, so writing works on a
            ' fresh profile.
            Directory.CreateDirectory(Path.GetDirectoryName(f))
            File.WriteAllText(f, content)
        Next
    End Sub

    <Fact>
    Public Sub Worker514BacksUpAndRestoresBothFilesInEachMode()
        ' Both live files always get the same content, so one Assert.All checks both.
        Dim live = {Path.Combine(Roaming, "Microsoft\Templates", "Normal.dotm"), Path.Combine(Roaming, "Microsoft\Office", "MSO1033.acl")}
        Keeping(live.Concat(Backups("SettingsWorker5_1_4", "Normal.dotm", "MSO1033.acl")),
            Sub()
                WriteAll(live, "user")
                Start("backup", "5.1.4")
                WriteAll(live, "candidate")
                ' The live files now hold "candidate", which the work-mode backup captures
                ' separately from the "user" copy taken before.
                Start("backup", "5.1.4", "work")
                WriteAll(live, "changed")
                Start("restore", "5.1.4")
                Assert.All(live, Sub(f) Assert.Equal("user", File.ReadAllText(f)))
                Start("restore", "5.1.4", "work")
                ' Each mode's restore must bring back the content from its own backup, not the
                ' other mode's or the last one written.
                Assert.All(live, Sub(f) Assert.Equal("candidate", File.ReadAllText(f)))
            End Sub)
    End Sub

    <Fact>
    Public Sub Worker543MovesSourcesAwayUntilItIsRestored()
        Dim sources = Path.Combine(Roaming, "Microsoft\Bibliography", "Sources.xml")
        Dim kept = Backups("SettingsWorker5_4_3", "Sources.xml").ToArray()
        Keeping(kept.Concat({sources}),
            Sub()
                ' The empty array runs the default mode and {"work"} runs work mode. mode.Length
                ' makes the contents differ per pass: "<Sources 0/>" then "<Sources 1/>".
                For Each mode In {New String() {}, New String() {"work"}}
                    ' Clearing both modes' backups lets each pass start without a backup left over
                    ' from the previous pass.
                    Array.ForEach(kept, AddressOf Remove)
                    WriteAll({sources}, "<Sources " & mode.Length & "/>")
                    Start({"backup", "5.4.3"}.Concat(mode).ToArray())
                    ' After a backup the live file is gone, not just copied.
                    Assert.False(File.Exists(sources))
                    Start({"restore", "5.4.3"}.Concat(mode).ToArray())
                    Assert.Equal("<Sources " & mode.Length & "/>", File.ReadAllText(sources))
                    ' A second backup replaces the first, which restore left in the backup folder.
                    WriteAll({sources}, "<Sources again/>")
                    Start({"backup", "5.4.3"}.Concat(mode).ToArray())
                    Start({"restore", "5.4.3"}.Concat(mode).ToArray())
                    Assert.Equal("<Sources again/>", File.ReadAllText(sources))
                Next
            End Sub)
    End Sub

    <Fact>
    Public Sub Verifier252ReadsWordsOptionsFromTheCurrentUsersRegistry()
        Dim wanted As New Dictionary(Of String, Integer) From {{"ShowTabs", 1}, {"ShowSpaces", 0}, {"ShowParaMarks", 0}, {"ShowHiddenText", 0},
                                                                {"ShowCondHyphens", 0}, {"ShowAnchors", 1}, {"ShowOptBreaks", 0}, {"ShowAllFormatting", 0}}
        Dim document = Write(P("a"))
        ' CreateSubKey opens the key, or creates it when absent, so the test runs even where Word
        ' never wrote options.
        Using options = Registry.CurrentUser.CreateSubKey("Software\Microsoft\Office\15.0\Word\Options")
            ' GetValue returns Nothing for an absent value, which the Finally block turns into a
            ' DeleteValue.
            Dim kept = wanted.Keys.ToDictionary(Function(name) name, Function(name) options.GetValue(name))
            Try
                For Each pair In wanted
                    options.SetValue(pair.Key, pair.Value, RegistryValueKind.DWord)
                Next
                Assert.True(New Verifier2_5_2().Verify(document, document, VerifyMode.Practice))
                ' Changing only ShowSpaces from 0 to 1 must flip the verdict, showing it depends
                ' on the registry.
                options.SetValue("ShowSpaces", 1, RegistryValueKind.DWord)
                Assert.False(New Verifier2_5_2().Verify(document, document, VerifyMode.Practice))
            Finally
                For Each pair In kept
                    ' DeleteValue with False does not throw when the value is already absent.
                    ' SetValue without a kind infers it from the saved object's type.
                    If pair.Value Is Nothing Then options.DeleteValue(pair.Key, False) Else options.SetValue(pair.Key, pair.Value)
                Next
            End Try
        End Using
    End Sub

End Class
