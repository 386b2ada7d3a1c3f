''' <summary>The rules that the jobs rest on, where a fault could hide.</summary>
Public Class RuleTests

    <Fact>
    Public Sub TextTlogIsBadWhenEmptyOrItsStoreFieldIsMissingOrNotNumeric()
        Using folder As New TlogFolder("in")
            File.WriteAllText(folder.PathOf("in/TLOG11111.DAT"), "")
            ' The second record has no tab and so no store field, and the count of 2 shows it is
            ' the record that fails.
            File.WriteAllText(folder.PathOf("in/TLOG22222.DAT"), "A" & vbTab & "22222" & vbLf & "B" & vbLf)
            File.WriteAllText(folder.PathOf("in/TLOG33333.DAT"), "A" & vbTab & "x" & vbLf)
            ' Twelve digits are refused even though they are numeric, because the store field must
            ' be exactly five digits.
            File.WriteAllText(folder.PathOf("in/TLOG44444.DAT"), "A" & vbTab & "123456789012" & vbLf)
            Dim output As String = Nothing
            Assert.Equal(0, folder.Run(".\in\TLOG*.*", output))
            Assert.Matches("Bad Tlog .*TLOG11111\.DAT \(0\)", output)
            Assert.Matches("Bad Tlog .*TLOG22222\.DAT \(2\)", output)
            Assert.Matches("Bad Tlog .*TLOG33333\.DAT \(1\)", output)
            Assert.Matches("Bad Tlog .*TLOG44444\.DAT \(1\)", output)
        End Using
    End Sub

    <Fact>
    Public Sub ArsTlogRules()
        Using folder As New TlogFolder("in")
            Dim records As New List(Of Byte())
            ' A transaction of 257 records holds 257 Mod 256 = 1 in byte 15, so the next one is found 256 records on.
            records.Add(TlogFolder.ArsRecord(&H10, &H1, &H23, &H45, 1))
            ' Filler records (first byte &H20) carry no count. One header, 256 fillers, a header
            ' and &H99 make the 259 records expected below.
            records.AddRange(Enumerable.Repeat(TlogFolder.ArsRecord(&H20), 256))
            records.Add(TlogFolder.ArsRecord(&H10, &H1, &H23, &H45, 2))
            records.Add(TlogFolder.ArsRecord(&H99))
            File.WriteAllBytes(folder.PathOf("in/TLOG12345.BIG"), TlogFolder.ArsTlog(records.ToArray()))
            ' A transaction of 256 records holds 0 in byte 15.
            records.Clear()
            records.Add(TlogFolder.ArsRecord(&H10, &H1, &H23, &H45, 0))
            ' One header and 255 fillers put the next header 256 records on, which count 0 must
            ' stand for. With that header and &H99, this makes 258 records.
            records.AddRange(Enumerable.Repeat(TlogFolder.ArsRecord(&H20), 255))
            records.Add(TlogFolder.ArsRecord(&H10, &H1, &H23, &H45, 2))
            records.Add(TlogFolder.ArsRecord(&H99))
            File.WriteAllBytes(folder.PathOf("in/TLOG12345.256"), TlogFolder.ArsTlog(records.ToArray()))
            ' Thirty-three bytes is not a whole number of 32-byte records, so this tlog must be
            ' bad before any record is counted.
            File.WriteAllBytes(folder.PathOf("in/TLOG12345.ODD"), New Byte(32) {})
            ' The header's count points two records on, past the end, and no &H99 record closes
            ' the tlog. This must make it bad with count 0.
            File.WriteAllBytes(folder.PathOf("in/TLOG12345.END"), TlogFolder.ArsTlog(TlogFolder.ArsRecord(&H10, &H1, &H23, &H45, 2), TlogFolder.ArsRecord(&H20)))
            ' &H4A unpacks to 4A, so the store digits hold a letter and the tlog must be bad.
            File.WriteAllBytes(folder.PathOf("in/TLOG12345.HEX"), TlogFolder.ArsTlog(TlogFolder.ArsRecord(&H10, &H1, &H23, &H4A, 2), TlogFolder.ArsRecord(&H99)))
            Dim output As String = Nothing
            Assert.Equal(0, folder.Run(".\in\TLOG*.* FORMAT=ARS", output))
            Assert.Matches("Good Tlog .*TLOG12345\.BIG \(259\)", output)
            Assert.Matches("Good Tlog .*TLOG12345\.256 \(258\)", output)
            Assert.Matches("Bad Tlog .*TLOG12345\.ODD \(0\)", output)
            Assert.Matches("Bad Tlog .*TLOG12345\.END \(0\)", output)
            Assert.Matches("Bad Tlog .*TLOG12345\.HEX \(0\)", output)
        End Using
    End Sub

    <Fact>
    Public Sub ParseCommandLineNamesUnnamedValuesAndKeepsQuotes()
        ' Unnamed values are named P1, P2 in order. Spaces around = are allowed, quotes stay in
        ' the value, and e= gives an empty value. The result's first element is left out of both
        ' comparisons.
        Dim args = CmdLine.ParseCommandLine("a b name = ""x y"" c=d e=")
        Assert.Equal({"P1", "P2", "name", "c", "e"}, args.Skip(1).Select(Function(arg) arg.Param))
        Assert.Equal({"a", "b", """x y""", "d", ""}, args.Skip(1).Select(Function(arg) arg.Value))
    End Sub

    <Fact>
    Public Sub ParseCommandFileSkipsCommentsAndBlankLines()
        Dim file As String = Path.GetTempFileName()
        Try
            ' Comment lines and blank or whitespace-only lines are dropped. Numbering of unnamed
            ' values starts again on each line, so z is P1 once more.
            IO.File.WriteAllLines(file, {"# a=1", "; b=2", "' c=3", "", "   ", "x y", "z"})
            Dim args = CmdLine.ParseCommandFile(file)
            Assert.Equal({"P1", "P2", "P1"}, args.Skip(1).Select(Function(arg) arg.Param))
            Assert.Equal({"x", "y", "z"}, args.Skip(1).Select(Function(arg) arg.Value))
        Finally
            IO.File.Delete(file)
        End Try
    End Sub

    <Fact>
    Public Sub TabDelimRecordToArrayStartsFieldsAtIndexOne()
        ' Index 0 is left Nothing and fields start at 1. A trailing tab adds no empty field, while
        ' two tabs in a row give one.
        Assert.Equal({Nothing, "a", "b"}, TabDelimRecordToArray("a" & vbTab & "b" & vbTab))
        Assert.Equal({Nothing, "a", "", "b"}, TabDelimRecordToArray("a" & vbTab & vbTab & "b"))
        Assert.Equal(0, UBound(TabDelimRecordToArray("")))
    End Sub

    ''' <summary>
    ''' 12.50 and -1234 are five characters long yet refused, so every character must be a digit.
    ''' </summary>
    <Theory>
    <InlineData("01234", True)>
    <InlineData("1234", False)>
    <InlineData("12.50", False)>
    <InlineData("-1234", False)>
    <InlineData("1234x", False)>
    Public Sub Is5DigitNumberTakesOnlyFiveDigits(text As String, expected As Boolean)
        Assert.Equal(expected, Is5DigitNumber(text))
    End Sub

    <Fact>
    Public Sub UnpackByteGivesTwoHexDigits()
        ' Each byte becomes two uppercase hex digits, with a leading zero below &H10.
        Assert.Equal("45", Convert.UnpackByte(&H45))
        Assert.Equal("0A", Convert.UnpackByte(&HA))
        Assert.Equal("C8", Convert.UnpackByte(&HC8))
    End Sub

End Class
