''' <summary>
''' Turns a command line, or a text file of such lines, into an array of name/value entries.
''' ParseCommandLine walks the text left to right and cuts out each name=value pair. Loose text
''' before or after a pair goes to ParseValuesOnly, which splits it into words and quoted chunks
''' stored under the generated names P1, P2 and so on. ParseCommandFile feeds each kept file line to
''' ParseCommandLine and joins the results. All three fill their arrays from index 1 and leave
''' element 0 unused, and the Debug.WriteLine tracing runs only when DEBUG is defined and changes no
''' result.
''' </summary>
Module CmdLine

    ''' <summary>
    ''' Entries keep input order, and values keep any surrounding double quotes. For a b name = "x
    ''' y" k=v the result holds P1=a, P2=b, name="x y" and k=v at indexes 1 to 4. An empty or
    ''' all-space line returns only the unused element 0.
    ''' </summary>
    Public Function ParseCommandLine(ByVal CommandLine As String) As CmdLineArgs()
        Dim Args() As CmdLineArgs
        Dim EqualPos As Integer
        Dim ParseWorkString As String
        Dim WorkString As String
        Dim CmdLineLen, ArgCount As Integer
        Dim TempPointer, NoParamCount As Integer
        Dim ValueEndPos, ParamStartPos As Integer
        Dim tArg() As String

        System.Diagnostics.Debug.WriteLine("Begin ParseCommandLine(" + CommandLine + ")")
        ReDim Args(0)
        ParseWorkString = Trim(CommandLine)
        System.Diagnostics.Debug.WriteLine("Trimmed CmdLine to:" + ParseWorkString)
        Do While ParseWorkString > ""
            System.Diagnostics.Debug.WriteLine("Begin Do While CmdLine > """"")
            System.Diagnostics.Debug.WriteLine("Search for equal sign")
            EqualPos = InStr(ParseWorkString, "=")
            System.Diagnostics.Debug.WriteLine("EqualPos:" + CStr(EqualPos))
            If EqualPos = 0 Then
                'no equal sign found, must be 1 or more unnamed parameters
                System.Diagnostics.Debug.WriteLine("Equal sign not found")
                System.Diagnostics.Debug.WriteLine("Call ParseValuesOnly(" + ParseWorkString + ")")
                tArg = ParseValuesOnly(ParseWorkString)
                System.Diagnostics.Debug.WriteLine("Begin For loop from 1 to " + CStr(UBound(tArg)))
                For TempPointer = 1 To UBound(tArg)
                    ' NoParamCount carries on from loose values stored earlier in this call, so
                    ' values after the last pair continue the numbering, such as P3 after P1 and
                    ' P2.
                    NoParamCount = NoParamCount + 1
                    System.Diagnostics.Debug.WriteLine("Increment NoParamCount to:" + CStr(NoParamCount))
                    ArgCount = ArgCount + 1
                    System.Diagnostics.Debug.WriteLine("Increment ArgCount to:" + CStr(ArgCount))
                    ReDim Preserve Args(ArgCount)
                    With Args(ArgCount)
                        .Param = "P" + CStr(NoParamCount)
                        .Value = tArg(TempPointer)
                        System.Diagnostics.Debug.WriteLine("Write to Args:" + .Param + "," + .Value)
                    End With
                Next TempPointer
                System.Diagnostics.Debug.WriteLine("Exit Do")
                Exit Do
            ElseIf EqualPos = 1 Then
                ' With "=" first there is no name to store, so the remaining text, including any
                ' later pairs, is dropped without an entry.
                System.Diagnostics.Debug.WriteLine("Equal sign found at position 1")
                System.Diagnostics.Debug.WriteLine("Exit Do")
                Exit Do
            End If
            System.Diagnostics.Debug.WriteLine("Equal sign found at position " + CStr(EqualPos))
            System.Diagnostics.Debug.WriteLine("CmdLine:" + ParseWorkString)
            'remove unwanted spaces from before the equal sign
            Do While InStr(EqualPos - 1, ParseWorkString, " ") = EqualPos - 1
                System.Diagnostics.Debug.WriteLine("""" + " " + """" + " found at " + CStr(EqualPos - 1))
                ' Each pass deletes the space left of "=" and shifts EqualPos back, so name  = v
                ' becomes name= v. ParseWorkString is always trimmed here, so its first character
                ' is not a space, EqualPos never drops to 1 and InStr's start stays at least 1.
                ParseWorkString = Mid(ParseWorkString, 1, EqualPos - 2) + Mid(ParseWorkString, EqualPos)
                System.Diagnostics.Debug.WriteLine("Remove """ + " " + """, new CmdLine:" + ParseWorkString)
                EqualPos = EqualPos - 1
                System.Diagnostics.Debug.WriteLine("Decrement EqualPos to:" + CStr(EqualPos))
            Loop
            ' Scanning back to the nearest space makes the name the last space-free run before
            ' "="; ParamStartPos stays 1 when the name opens the string.
            TempPointer = EqualPos - 1
            ParamStartPos = 1
            System.Diagnostics.Debug.WriteLine("ParamStartPos initially set to:" + CStr(ParamStartPos))
            'find the closest whitespace before the equal sign
            System.Diagnostics.Debug.WriteLine("Search for closest " + """" + " " + """" + " preceding equal sign at position " + CStr(EqualPos))
            Do While TempPointer > 0
                If InStr(TempPointer, ParseWorkString, " ") = TempPointer Then
                    System.Diagnostics.Debug.WriteLine("""" + " " + """" + " found at position " + CStr(TempPointer))
                    ParamStartPos = TempPointer + 1
                    System.Diagnostics.Debug.WriteLine("ParamStartPos set to:" + CStr(ParamStartPos))
                    Exit Do
                End If
                TempPointer = TempPointer - 1
            Loop
            If ParamStartPos > 1 Then
                ' Loose text before the name is stored first as numbered values, which keeps input
                ' order. It is never empty, because the trimmed string starts with a non-space
                ' character.
                WorkString = Trim(Mid(ParseWorkString, 1, ParamStartPos - 1))
                System.Diagnostics.Debug.WriteLine("Place text to the left of ParamStartPos into WorkString:" + WorkString)
                ParseWorkString = Mid(ParseWorkString, ParamStartPos)
                System.Diagnostics.Debug.WriteLine("Place text starting at ParamStartPos into CmdLine, new CmdLine:" + ParseWorkString)
                ' The cut makes the old EqualPos stale; it now equals the name's length plus one.
                EqualPos = InStr(ParseWorkString, "=")
                System.Diagnostics.Debug.WriteLine("Find equal sign again, set EqualPos to:" + CStr(EqualPos))
                ParamStartPos = 1
                System.Diagnostics.Debug.WriteLine("Set ParamStartPos to 1")
                'write out everything prior to the find
                System.Diagnostics.Debug.WriteLine("Call ParseValuesOnly(" + WorkString + ")")
                tArg = ParseValuesOnly(WorkString)
                System.Diagnostics.Debug.WriteLine("Begin For loop from 1 to " + CStr(UBound(tArg)))
                For TempPointer = 1 To UBound(tArg)
                    NoParamCount = NoParamCount + 1
                    System.Diagnostics.Debug.WriteLine("Increment NoParamCount to:" + CStr(NoParamCount))
                    ArgCount = ArgCount + 1
                    System.Diagnostics.Debug.WriteLine("Increment ArgCount to:" + CStr(ArgCount))
                    ReDim Preserve Args(ArgCount)
                    With Args(ArgCount)
                        .Param = "P" + CStr(NoParamCount)
                        .Value = tArg(TempPointer)
                        System.Diagnostics.Debug.WriteLine("Write to Args:" + .Param + "," + .Value)
                    End With
                Next TempPointer
            End If
            'remove unwanted spaces from after the equal sign
            Do While InStr(EqualPos + 1, ParseWorkString, " ") = EqualPos + 1
                System.Diagnostics.Debug.WriteLine("""" + " " + """" + " found at position " + CStr(EqualPos + 1))
                ' Deleting to the right of "=" leaves EqualPos valid. Once "=" ends the string,
                ' InStr's start lies past the end, it returns 0 and the loop stops.
                ParseWorkString = Mid(ParseWorkString, 1, EqualPos) + Mid(ParseWorkString, EqualPos + 2)
                System.Diagnostics.Debug.WriteLine("Remove """ + " " + """, new CmdLine:" + ParseWorkString)
            Loop
            ' Nothing follows "=", so the name gets an empty value; no text remains, so leaving
            ' the loop loses no input.
            If Len(ParseWorkString) = EqualPos Then
                'no value found
                System.Diagnostics.Debug.WriteLine("No value found after parameter name")
                ArgCount = ArgCount + 1
                System.Diagnostics.Debug.WriteLine("Increment ArgCount to " + CStr(ArgCount))
                ReDim Preserve Args(ArgCount)
                With Args(ArgCount)
                    .Param = Mid(ParseWorkString, 1, EqualPos - 1)
                    .Value = ""
                    System.Diagnostics.Debug.WriteLine("Write to Args:" + .Param + "," + .Value)
                End With
                System.Diagnostics.Debug.WriteLine("Exit Do")
                Exit Do
            End If
            System.Diagnostics.Debug.WriteLine("ValueEndPos initially set to 0")
            ValueEndPos = 0
            ' Without a closing quote ValueEndPos stays 0 and the next-word rule below applies, so
            ' the value keeps its lone opening quote.
            If InStr(EqualPos + 1, ParseWorkString, """") = EqualPos + 1 Then
                'string is double quoted, so value ends with ending double quote
                System.Diagnostics.Debug.WriteLine("""" + " found at position " + CStr(EqualPos + 1))
                'set ValueEndPos the position of the next double quote
                ValueEndPos = InStr(EqualPos + 2, ParseWorkString, """")
                System.Diagnostics.Debug.WriteLine("End quote found, ValueEndPos:" + CStr(ValueEndPos))
            End If
            If ValueEndPos = 0 Then
                'next word found is the value
                ValueEndPos = InStr(EqualPos + 2, ParseWorkString, " ") - 1
                If ValueEndPos = -1 Then
                    ValueEndPos = Len(ParseWorkString)
                End If
                System.Diagnostics.Debug.WriteLine("End of value at ValueEndPos:" + CStr(ValueEndPos))
            End If
            ' WorkString holds name=value from position 1, so EqualPos still marks its "=". For
            ' name="x y" k=v, EqualPos is 5 and ValueEndPos is 10, giving Param name and Value "x
            ' y" with quotes, and k=v is left for the next pass.
            WorkString = Mid(ParseWorkString, 1, ValueEndPos)
            System.Diagnostics.Debug.WriteLine("Parameter/Value pair put in WorkString:" + WorkString)
            ParseWorkString = Trim(Mid(ParseWorkString, ValueEndPos + 1))
            System.Diagnostics.Debug.WriteLine("Place text starting at (ValueEndPos+1) into CmdLine, new CmdLine:" + ParseWorkString)
            ArgCount = ArgCount + 1
            System.Diagnostics.Debug.WriteLine("Increment ArgCount to " + CStr(ArgCount))
            ReDim Preserve Args(ArgCount)
            With Args(ArgCount)
                .Param = Mid(WorkString, 1, EqualPos - 1)
                .Value = Mid(WorkString, EqualPos + 1)
                System.Diagnostics.Debug.WriteLine("Write to Args:" + .Param + "," + .Value)
            End With
            System.Diagnostics.Debug.WriteLine("Loop")
        Loop
        System.Diagnostics.Debug.WriteLine("Return arguments")
        Return (Args)
    End Function

    ''' <summary>
    ''' Each double-quoted chunk, from its opening through its closing quote, becomes one value with
    ''' the quotes kept, and other text is split on single spaces. Results start at index 1 in input
    ''' order, so a "b c" d gives a, "b c" and d.
    ''' </summary>
    Public Function ParseValuesOnly(ByVal CommandLine As String) As String()
        Dim tempString As String
        Dim OpenQuotePos, CloseQuotePos As Integer
        Dim i As Integer
        Dim ctr As Integer
        Dim tArg() As String
        Dim tempStringWork As String

        ReDim tArg(0)
        tempStringWork = CommandLine
        Do While tempStringWork > ""
            OpenQuotePos = InStr(tempStringWork, """")
            If OpenQuotePos = 0 Then
                'no more quoted values, pass the remaining words into tArg()
                Dim Words As String() = Split(tempStringWork, " ")
                For ctr = 0 To UBound(Words)
                    i = i + 1
                    ReDim Preserve tArg(i)
                    tArg(i) = Words(ctr)
                Next
                Exit Do
            ElseIf OpenQuotePos > 1 Then
                tempString = Trim(Mid(tempStringWork, 1, OpenQuotePos - 1))
                tempStringWork = Trim(Mid(tempStringWork, OpenQuotePos))
                Dim Words As String() = Split(tempString, " ")
                For ctr = 0 To UBound(Words)
                    i = i + 1
                    ReDim Preserve tArg(i)
                    tArg(i) = Words(ctr)
                Next
            End If
            ' Position 1 now always holds the opening quote, because the text before it was cut
            ' off above, so searching from 2 finds its partner.
            CloseQuotePos = InStr(2, tempStringWork, """")
            If CloseQuotePos = 0 Then
                'no closing quote, pass the remaining words into tArg()
                Dim Words As String() = Split(tempStringWork, " ")
                For ctr = 0 To UBound(Words)
                    i = i + 1
                    ReDim Preserve tArg(i)
                    tArg(i) = Words(ctr)
                Next
                Exit Do
            End If
            'get value within the quotes
            tempString = Mid(tempStringWork, 1, CloseQuotePos)
            tempStringWork = Trim(Mid(tempStringWork, CloseQuotePos + 1))
            'add arg to array
            i = i + 1
            ReDim Preserve tArg(i)
            tArg(i) = tempString
        Loop
        Return (tArg)
    End Function

    ''' <summary>
    ''' Each trimmed line that is not blank and does not start with #, ; or ' is parsed on its own,
    ''' and its entries are appended in file order from index 1. Unnamed values are numbered per
    ''' line, so P1 can appear once for each line, and repeated names are all kept.
    ''' </summary>
    Public Function ParseCommandFile(ByVal CommandFile As String) As CmdLineArgs()
        Dim FileReader As System.IO.StreamReader
        Dim StringIn As String
        Dim ChrOne As String
        Dim Args() As CmdLineArgs
        Dim i, ArgCount As Integer
        Dim tCmdLine() As CmdLineArgs

        ReDim Args(0)

        Try
            FileReader = System.IO.File.OpenText(CommandFile)
            Do While FileReader.Peek <> -1
                StringIn = Trim(FileReader.ReadLine())
                If StringIn > "" Then
                    'ignore lines with these 1st characters
                    ChrOne = Mid(StringIn, 1, 1)
                    Select Case ChrOne
                        Case "#" : Continue Do
                        Case ";" : Continue Do
                        Case "'" : Continue Do
                    End Select
                    tCmdLine = ParseCommandLine(StringIn)
                    For i = 1 To UBound(tCmdLine)
                        ArgCount = ArgCount + 1
                        ReDim Preserve Args(ArgCount)
                        With Args(ArgCount)
                            .Param = tCmdLine(i).Param
                            .Value = tCmdLine(i).Value
                        End With
                    Next
                End If
            Loop
            FileReader.Close()
        Catch E As Exception
            Try
                ' If OpenText itself failed, FileReader is still Nothing and this Close throws;
                ' the empty Catch swallows that so the first error is the one reported.
                FileReader.Close()
            Catch
                'ignore error closing unopened file
            End Try
            ' Callers get a plain Exception carrying only the message; the original exception
            ' type, such as a missing-file error, and its stack trace are not passed on.
            Throw New Exception(E.Message)
        End Try

        Return (Args)

    End Function

End Module
