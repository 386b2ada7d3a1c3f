''' <summary>One test for each job of shared/JOBS.md, run through the built program.</summary>
Public Class JobTests

    <Fact>
    Public Sub ShowsUsage()
        Using folder As New TlogFolder()
            Dim output As String = Nothing
            ' With no subfolders made, /? must still end with exit code 0 and print the usage
            ' text.
            Assert.Equal(0, folder.Run("/?", output))
            Assert.Contains("Usage:", output)
        End Using
    End Sub

    <Fact>
    Public Sub ChecksTextTlogs()
        Using folder As New TlogFolder("in")
            ' The expected count of 2 for these three lines means the blank line is not counted. A
            ' later store field of 1234 must still pass, and the extra third field on the first
            ' line is ignored.
            File.WriteAllText(folder.PathOf("in/TLOG01234.DAT"), "A" & vbTab & "01234" & vbTab & "x" & vbLf & vbLf & "B" & vbTab & "1234" & vbLf)
            ' The second record names store 01235, not the 01234 of the file name, so this tlog is
            ' bad and its count ends at that record, 2.
            File.WriteAllText(folder.PathOf("in/TLOG01234.BAD"), "A" & vbTab & "01234" & vbLf & "B" & vbTab & "01235" & vbLf & "C" & vbTab & "01234" & vbLf)
            ' TLOGABCDE matches the TLOG*.* pattern, but a name without digits after TLOG must not
            ' be reported at all.
            File.WriteAllText(folder.PathOf("in/TLOGABCDE.DAT"), "A" & vbTab & "01234" & vbLf)
            Dim output As String = Nothing
            ' Finding a bad tlog is not an error: the run must still end with exit code 0.
            Assert.Equal(0, folder.Run(".\in\TLOG*.*", output))
            Assert.Matches("Good Tlog .*TLOG01234\.DAT \(2\)", output)
            Assert.Matches("Bad Tlog .*TLOG01234\.BAD \(2\)", output)
            Assert.DoesNotContain("TLOGABCDE", output)
        End Using
    End Sub

    <Fact>
    Public Sub ChecksArsTlogs()
        Using folder As New TlogFolder("in")
            ' Two transaction headers (first byte &H10) each carry count 2, so each one points to
            ' the record two places on. A closing &H99 record follows, and all four records must
            ' be counted.
            File.WriteAllBytes(folder.PathOf("in/TLOG12345.DAT"), TlogFolder.ArsTlog(
                TlogFolder.ArsRecord(&H10, &H1, &H23, &H45, 2), TlogFolder.ArsRecord(&H20),
                TlogFolder.ArsRecord(&H10, &H1, &H23, &H45, 2), TlogFolder.ArsRecord(&H99)))
            ' The second header's packed store bytes end in &H46 instead of &H45, so it no longer
            ' matches the file's store, and the count stops at 2.
            File.WriteAllBytes(folder.PathOf("in/TLOG12345.BAD"), TlogFolder.ArsTlog(
                TlogFolder.ArsRecord(&H10, &H1, &H23, &H45, 2), TlogFolder.ArsRecord(&H20),
                TlogFolder.ArsRecord(&H10, &H1, &H23, &H46, 2), TlogFolder.ArsRecord(&H99)))
            Dim output As String = Nothing
            Assert.Equal(0, folder.Run(".\in\TLOG*.* FORMAT=ARS", output))
            Assert.Matches("Good Tlog .*TLOG12345\.DAT \(4\)", output)
            Assert.Matches("Bad Tlog .*TLOG12345\.BAD \(2\)", output)
        End Using
    End Sub

    <Fact>
    Public Sub MovesCheckedTlogs()
        Using folder As New TlogFolder("in", "good", "bad")
            File.WriteAllText(folder.PathOf("in/TLOG01234.DAT"), "A" & vbTab & "01234" & vbLf)
            ' Store 09999 differs from the 01234 in its name, so this tlog must go to the bad
            ' folder under its own name.
            File.WriteAllText(folder.PathOf("in/TLOG01234.BAD"), "A" & vbTab & "09999" & vbLf)
            ' An empty TLOG01234.DAT already sits in the good folder, so the moved tlog must take
            ' the suffix .000 rather than overwrite it.
            File.WriteAllText(folder.PathOf("good/TLOG01234.DAT"), "")
            Dim output As String = Nothing
            Assert.Equal(0, folder.Run(".\in\TLOG*.* GOODDIR=.\good BADDIR=.\bad", output))
            Assert.Contains("Moved ", output)
            Assert.True(File.Exists(folder.PathOf("good/TLOG01234.DAT.000")))
            Assert.True(File.Exists(folder.PathOf("bad/TLOG01234.BAD")))
            Assert.Empty(Directory.GetFiles(folder.PathOf("in")))
        End Using
    End Sub

    <Fact>
    Public Sub ReadsParametersFromCommandFile()
        Using folder As New TlogFolder("in")
            File.WriteAllText(folder.PathOf("in/TLOG01234.DAT"), "A" & vbTab & "01234" & vbLf)
            ' Lines starting with #, ; or ' are ignored. The file's INPUTPATH and FORMAT must win
            ' over the command line's missing folder and FORMAT=XML, which RefusesInputMistakes
            ' shows would fail.
            File.WriteAllLines(folder.PathOf("cmd.txt"), {"# FORMAT=XML", "; GOODDIR=.\in", "' BADDIR=.\in", "INPUTPATH=.\in\TLOG*.*", "FORMAT=TROVATO"})
            Dim output As String = Nothing
            Assert.Equal(0, folder.Run(".\none\TLOG*.* FORMAT=XML CMDFILE=.\cmd.txt", output))
            Assert.Matches("Good Tlog .*TLOG01234\.DAT \(1\)", output)
        End Using
    End Sub

    <Theory>
    <InlineData(".\in\TLOG*.* GOODDIR=.\good", "Bad directory not specified.")>
    <InlineData(".\in\TLOG*.* BADDIR=.\bad", "Good directory not specified.")>
    <InlineData(".\in\TLOG*.* GOODDIR=.\in BADDIR=.\bad", "Good directory and input directory are the same.")>
    <InlineData(".\in\TLOG*.* GOODDIR=.\good BADDIR=.\in", "Bad directory and input directory are the same.")>
    <InlineData(".\in\TLOG*.* GOODDIR=.\good BADDIR=.\good", "Good directory and bad directory are the same.")>
    <InlineData(".\in\TLOG*.* GOODDIR=.\none BADDIR=.\bad", "Invalid directory")>
    <InlineData(".\in\TLOG*.* FORMAT=XML", "Invalid format XML")>
    <InlineData(".\none\TLOG*.*", "Invalid input path")>
    <InlineData("CMDFILE=.\none.txt", "Could not find file")>
    Public Sub RefusesInputMistakes(arguments As String, message As String)
        Using folder As New TlogFolder("in", "good", "bad")
            File.WriteAllText(folder.PathOf("in/TLOG01234.DAT"), "A" & vbTab & "01234" & vbLf)
            Dim output As String = Nothing
            Assert.Equal(1, folder.Run(arguments, output))
            Assert.Contains("Error ! " & message, output)
            ' The tlog is still in the input folder, so each of these mistakes must be caught
            ' before any file is moved.
            Assert.True(File.Exists(folder.PathOf("in/TLOG01234.DAT")))
        End Using
    End Sub

End Class
