''' <summary>
''' Each test starts the built program as the desktop caller does, on a stand-in phone folder in a
''' temp directory, and answers its challenge.
''' </summary>
Public Class PipeTests
    Implements IDisposable

    Private ReadOnly work As String = Directory.CreateTempSubdirectory("dcp").FullName
    Private ReadOnly phone As String = Path.Combine(work, "phone")
    ''' <summary>
    ''' Each Start copies these into the child's environment, so a test can change an entry before a
    ''' later Start to change what the phone stub reports. TMPDIR points at work, so the lock file
    ''' that test CpShowsProgress deletes is expected there.
    ''' </summary>
    Private ReadOnly env As New Dictionary(Of String, String) From {
        {"IPHONE_ROOT", phone}, {"IPHONE_NAME", "Bob's phone"}, {"IPHONE_TYPE", "iPhone4,1"},
        {"IPHONE_VERSION", "6.1.3"}, {"IPHONE_ID", "a1b2c3"}, {"IPHONE_JAILBREAK", "1"}, {"TMPDIR", work}}

    ''' <summary>
    ''' The phone gets two root folders, a nested JPEG, a root text file and a 196610-byte random
    ''' video.
    ''' </summary>
    Public Sub New()
        Directory.CreateDirectory(Path.Combine(phone, "DCIM", "100APPLE"))
        Directory.CreateDirectory(Path.Combine(phone, "Music"))
        File.WriteAllText(Path.Combine(phone, "DCIM", "100APPLE", "IMG_0001.JPG"), "jpeg")
        File.WriteAllText(Path.Combine(phone, "Notes.txt"), "notes")
        ' 196610 bytes are 3 chunks of 65536 but only 2 whole chunks of 65537, where rounding would give 3.
        File.WriteAllBytes(Path.Combine(phone, "video.mov"), RandomNumberGenerator.GetBytes(196610))
    End Sub

    ''' <summary>
    ''' A recursive delete also removes any local copies the tests made under work.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(work, True)
    End Sub

    ''' <summary>Starts the program and answers its challenge with reply, or with the right HMAC.</summary>
    Private Function Start(Optional reply As String = Nothing) As Process
        ' The built DLL is run from the test output folder, and only stdin and stdout are
        ' redirected.
        Dim info As New ProcessStartInfo("dotnet", Path.Combine(AppContext.BaseDirectory, "DuperCopyPipe.dll")) With {
            .RedirectStandardInput = True, .RedirectStandardOutput = True}
        For Each pair In env
            info.Environment(pair.Key) = pair.Value
        Next
        Dim program As Process = Process.Start(info)
        ' This first line is sent ahead of the challenge, and no assertion depends on its text.
        program.StandardInput.WriteLine("ignored")
        Dim challenge As String = program.StandardOutput.ReadLine()
        ' The challenge must be exactly twenty capitals from A to Y.
        Assert.Matches("^[A-Y]{20}$", challenge)
        Dim hash As Byte() = HMACSHA1.HashData(Encoding.ASCII.GetBytes("SHARED_CHECK_KEY_PLACEHOLDER"), Encoding.ASCII.GetBytes(challenge))
        ' Each of the 20 HMAC-SHA1 bytes is written with "X", which has no zero padding, so 0x0A
        ' gives "A" and 0x1F gives "1F". The reply therefore runs from 20 to 40 characters, and
        ' the program has to accept that form.
        program.StandardInput.WriteLine(If(reply, String.Concat(hash.Select(Function(b) b.ToString("X")))))
        Return program
    End Function

    ''' <summary>Sends the commands in one write, ends the input and returns what followed the challenge.</summary>
    Private Shared Function Finish(program As Process, ParamArray commands() As String) As String
        ' Each command ends in a bare LF. Closing stdin afterwards gives the program end of input
        ' after the last command.
        program.StandardInput.Write(String.Concat(commands.Select(Function(c) c & vbLf)))
        program.StandardInput.Close()
        ' The read starts before the wait, so the child never blocks on a full output pipe while
        ' the test waits for it to exit.
        Dim output As Task(Of String) = program.StandardOutput.ReadToEndAsync()
        ' The 30-second bound keeps a hung program from stalling the test run.
        If Not program.WaitForExit(30000) Then
            program.Kill()
        End If
        ' Exit code 0 is expected even after a rejected handshake or a command that threw.
        Assert.Equal(0, program.ExitCode)
        Return output.Result
    End Function

    Private Function Run(ParamArray commands() As String) As String
        Return Finish(Start(), commands)
    End Function

    Private Shared Function Reply(command As String, result As String) As String
        ' For example, Reply("ic", "TRUE") gives "ic" CR LF "TRUE" LF, which is the echoed command
        ' and then its result.
        Return command & vbCrLf & result & vbLf
    End Function

    <Fact>
    Public Sub HandshakeOpensTheSessionOnlyForTheRightReply()
        ' With the right reply and no commands, the only output is OK.
        Assert.Equal("OK" & vbLf, Run())
        ' The command goes in the same write as the wrong reply, before the program can end.
        Assert.Equal("", Finish(Start("0BAD" & vbLf & "mk" & vbTab & "/New")))
        Assert.False(Directory.Exists(Path.Combine(phone, "New")))
    End Sub

    <Fact>
    Public Sub IcTellsWhetherThePhoneIsConnected()
        Assert.Equal("OK" & vbLf & Reply("ic", "TRUE"), Run("ic"))
        ' A root that is not an existing folder makes the stub report an unplugged phone.
        env("IPHONE_ROOT") = Path.Combine(work, "unplugged")
        Assert.Equal("OK" & vbLf & Reply("ic", "FALSE"), Run("ic"))
    End Sub

    <Fact>
    Public Sub DnDiAndIdDescribeThePhone()
        ' di is the type and the version joined by a space, with "Jailbroken" added when
        ' IPHONE_JAILBREAK is "1".
        Assert.Equal("OK" & vbLf & Reply("dn", "Bob's phone") & Reply("di", "iPhone4,1 6.1.3 Jailbroken") & Reply("id", "a1b2c3"),
                     Run("dn", "di", "id"))
        env("IPHONE_JAILBREAK") = "0"
        Assert.Equal("OK" & vbLf & Reply("di", "iPhone4,1 6.1.3"), Run("di"))
    End Sub

    <Fact>
    Public Sub GpAndGfListFoldersAndFilesAndNothingForAMissingFolder()
        Dim files As String = Reply("gf" & vbTab & "/DCIM/100APPLE", "IMG_0001.JPG" & vbTab)
        ' Both folder orders are accepted because directory enumeration order is not fixed. Each
        ' name ends in a tab, and gf on a missing folder writes no reply line at all.
        Assert.Contains(Run("gp" & vbTab & "/", "gf" & vbTab & "/DCIM/100APPLE", "gf" & vbTab & "/nope"),
                        {"OK" & vbLf & Reply("gp" & vbTab & "/", "DCIM" & vbTab & "Music" & vbTab) & files,
                         "OK" & vbLf & Reply("gp" & vbTab & "/", "Music" & vbTab & "DCIM" & vbTab) & files})
    End Sub

    <Fact>
    Public Sub FeTellsWhetherAPathExistsAndACommandWithoutFieldsKeepsTheLastPath()
        ' The bare "fe" reuses "/nope" from the command before it, so it answers FALSE.
        Assert.Equal("OK" & vbLf & Reply("fe" & vbTab & "/Notes.txt", "TRUE") & Reply("fe" & vbTab & "/nope", "FALSE") & Reply("fe", "FALSE"),
                     Run("fe" & vbTab & "/Notes.txt", "fe" & vbTab & "/nope", "fe"))
    End Sub

    <Fact>
    Public Sub RmDeletesAFileAndAnswersFalseWhenThereIsNone()
        ' The second rm finds no file, and its answer is spelled "False".
        Assert.Equal("OK" & vbLf & Reply("rm" & vbTab & "/Notes.txt", "TRUE") & Reply("rm" & vbTab & "/Notes.txt", "False"),
                     Run("rm" & vbTab & "/Notes.txt", "rm" & vbTab & "/Notes.txt"))
        Assert.False(File.Exists(Path.Combine(phone, "Notes.txt")))
    End Sub

    <Fact>
    Public Sub MkCreatesAFolderOnlyOnce()
        ' The second mk finds the folder already there and answers FALSE.
        Assert.Equal("OK" & vbLf & Reply("mk" & vbTab & "/New", "TRUE") & Reply("mk" & vbTab & "/New", "FALSE"),
                     Run("mk" & vbTab & "/New", "mk" & vbTab & "/New"))
        Assert.True(Directory.Exists(Path.Combine(phone, "New")))
    End Sub

    <Fact>
    Public Sub CpCopiesAFileFromThePhoneOverAnOlderCopy()
        Dim copy As String = Path.Combine(work, "v.mov")
        ' The stale copy is larger than the source, so the byte comparison below also proves it
        ' was truncated.
        File.WriteAllBytes(copy, New Byte(299999) {})
        Dim cp As String = "cp" & vbTab & "/video.mov" & vbTab & copy, missing As String = "cp" & vbTab & "/nope" & vbTab & copy
        ' 196610 \ 65537 gives 2 whole chunks, which shows up as "2/2". A missing source gives
        ' "0/0" and FALSE. Note the space before the tab after "copystatus".
        Assert.Equal("OK" & vbLf & Reply(cp, "copystatus " & vbTab & "2/2" & vbTab & "TRUE") & Reply(missing, "copystatus " & vbTab & "0/0" & vbTab & "FALSE"),
                     Run(cp, missing))
        Assert.Equal(File.ReadAllBytes(Path.Combine(phone, "video.mov")), File.ReadAllBytes(copy))
    End Sub

    <Fact>
    Public Sub CpShowsProgressAndDeletingTheLockFileCancelsIt()
        Dim slow As String = Path.Combine(phone, "slow.mov"), copy As String = Path.Combine(work, "s.mov")
        ' A named pipe makes the program's reads wait on the writer thread below, so the copy
        ' stays in progress.
        Process.Start("mkfifo", slow).WaitForExit()
        ' A phone file that arrives slowly: a kilobyte each tenth of a second, for half a minute.
        Task.Run(Sub()
                     ' Opening the FIFO for writing blocks until the program opens it for reading.
                     Using fifo As New FileStream(slow, FileMode.Open, FileAccess.Write, FileShare.ReadWrite)
                         For i = 1 To 300
                             fifo.Write(New Byte(999) {})
                             Threading.Thread.Sleep(100)
                         Next
                     End Using
                 End Sub)
        Dim program As Process = Start()
        program.StandardInput.WriteLine("cp" & vbTab & "/slow.mov" & vbTab & copy)
        Assert.Equal("OK", program.StandardOutput.ReadLine())
        ' A curchunk progress line comes before any reply, and by then the destination file
        ' already exists.
        Assert.StartsWith("curchunk" & vbTab, program.StandardOutput.ReadLine())
        Assert.True(File.Exists(copy))
        ' Deleting the lock file cancels the copy. The reply is then "0/0" and TRUE, and the
        ' partial copy is removed.
        File.Delete(Path.Combine(work, "dpcopypipe.lck"))
        Assert.EndsWith(Reply("cp" & vbTab & "/slow.mov" & vbTab & copy, "copystatus " & vbTab & "0/0" & vbTab & "TRUE"), Finish(program))
        Assert.False(File.Exists(copy))
    End Sub

    <Fact>
    Public Sub CtCopiesAFileOrAWholeFolderToThePhone()
        Dim local As String = Path.Combine(work, "local")
        Directory.CreateDirectory(Path.Combine(local, "sub"))
        ' "%3A" in a local name is expected to arrive on the phone as a colon.
        File.WriteAllText(Path.Combine(local, "a%3Ab.txt"), "ab")
        File.WriteAllText(Path.Combine(local, "sub", "Thumbs.db"), "")
        File.WriteAllText(Path.Combine(local, "sub", ".DS_Store"), "")
        File.WriteAllText(Path.Combine(local, "sub", "c.txt"), "c")
        ' The folder lands under the phone root by its own name, and toFile overwrites the
        ' existing Notes.txt.
        Dim folder As String = "ct" & vbTab & local & vbTab & "/", toFile As String = "ct" & vbTab & Path.Combine(local, "sub", "c.txt") & vbTab & "/Notes.txt",
            missing As String = "ct" & vbTab & Path.Combine(work, "nope") & vbTab & "/"
        Assert.Equal("OK" & vbLf & Reply(folder, "TRUE") & Reply(toFile, "TRUE") & Reply(missing, "FALSE"), Run(folder, toFile, missing))
        ' Order() is needed because enumeration order is not fixed. Thumbs.db and .DS_Store must
        ' not be copied, as the next line checks.
        Assert.Equal({"a:b.txt", "sub"}, Directory.GetFileSystemEntries(Path.Combine(phone, "local")).Select(AddressOf Path.GetFileName).Order())
        Assert.Equal({"c.txt"}, Directory.GetFileSystemEntries(Path.Combine(phone, "local", "sub")).Select(AddressOf Path.GetFileName))
        Assert.Equal("c", File.ReadAllText(Path.Combine(phone, "Notes.txt")))
    End Sub

    <Fact>
    Public Sub AnUnknownCommandGetsCmdKO()
        Assert.Equal("OK" & vbLf & Reply("zz", "cmd KO"), Run("zz"))
    End Sub

    <Fact>
    Public Sub QAndQuitEndTheProgramBeforeTheNextCommand()
        ' Both q and quit stop the program before the following mk, so neither folder A nor folder
        ' B appears.
        Assert.Equal("OK" & vbLf, Run("q", "mk" & vbTab & "/A"))
        Assert.Equal("OK" & vbLf, Run("quit", "mk" & vbTab & "/B"))
        Assert.Equal({"DCIM", "Music"}, Directory.GetDirectories(phone).Select(AddressOf Path.GetFileName).Order())
    End Sub

    <Fact>
    Public Sub ACommandThatThrowsGetsNoReplyAndTheNextCommandRuns()
        ' Creating a folder below a file throws in the stub. That command gets no reply line, ic
        ' is still answered, and q ends the run.
        Assert.Equal("OK" & vbLf & Reply("ic", "TRUE"), Run("mk" & vbTab & "/Notes.txt/sub", "ic", "q"))
    End Sub
End Class
