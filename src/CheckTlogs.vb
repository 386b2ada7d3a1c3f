Option Explicit On
Option Strict On

Imports System.IO

Public Structure CmdLineArgs
    Dim Param As String      'Parameter name (ie BADDIR)
    Dim Value As String      'Value assigned to that parameter
End Structure

Module CheckTlogs

    Const LARGE_TRAN_READ_AHEAD_LIMIT As Integer = 3

    Dim m_sInputPath As String = ""         'Tlog input file or path
    Dim m_sInputDir As String = ""          'Necessary because MoveFile requires the directory name
    Dim m_sGoodDir As String = ""           'Tlog containing good data
    Dim m_sBadDir As String = ""            'Tlog containing bad data
    Dim m_bMoveFiles As Boolean = False     'Whether to move the tlog files at all
    Dim m_sFormat As String = ""            'Trovato or ARS

    Sub Main()
        'Main entry point in this program

        If Trim(UCase(Command())) = "?" OrElse Trim(UCase(Command())) = "-?" OrElse Trim(UCase(Command())) = "/?" Then
            'Show usage if '?' or '-?' or '/?' is specified on the command line
            Usage()
            Exit Sub
        End If

        ' Any exception ends the whole run, so files not yet reached are neither checked nor
        ' moved.
        Try
            GetCmdLineArgs()        'Get command line args
            ValidateParameters()    'Look for missing parameters
            ProcessTlogFiles()
        Catch x As Exception
            'Exceptions in this application are generally user input errors and do not
            'need a call stack or inner exception information
            Console.Write("Error ! {0}", x.Message)
            ' A failure sets exit code 1; the usage screen and normal runs leave it at 0.
            Environment.ExitCode = 1
        End Try

    End Sub

    Public Sub GetCmdLineArgs()
        'Responsible for looking at command line args, parsing them, and assigning them
        'to the variables appropriate for each parameter name

        Dim sCmdLine As String          'Original unaltered command line
        Dim sCmdFile As String          'Path of the optionally used CMDFILE
        Dim aArgs() As CmdLineArgs      'Array of command line args
        Dim i As Integer                'Loop counter
        Dim j As Integer                'Loop counter
        Dim sParamAdj As String         'Parameter name, uppercased for comparison

        sCmdLine = Command()

        'Exit routine when no command line args exist...default values will be used
        If sCmdLine = "" Then Exit Sub

        'First read and assign parameter values from the command line.

        aArgs = CmdLine.ParseCommandLine(sCmdLine)  'Turn command line into array

        'Get the command line parameters into the appropriate variables
        For i = 1 To UBound(aArgs)

            ' Parsed arguments are read from index 1, and element 0 is never used.
            Debug.WriteLine(aArgs(i).Param & "=" & aArgs(i).Value)
            sParamAdj = UCase(aArgs(i).Param)   'Uppercase parameter name

            Select Case sParamAdj
                Case "P1", "INPUTPATH"
                    m_sInputPath = aArgs(i).Value
                Case "GOODDIR"
                    m_sGoodDir = aArgs(i).Value
                Case "BADDIR"
                    m_sBadDir = aArgs(i).Value
                Case "FORMAT"
                    m_sFormat = aArgs(i).Value
                Case "CMDFILE"
                    sCmdFile = aArgs(i).Value
            End Select
        Next i

        ' Command file values are applied after the command line, so they override any parameter
        ' given in both. A CMDFILE entry inside the command file is not followed.
        If sCmdFile > "" Then
            'Use the switches specified in CMDFILE

            Try
                aArgs = CmdLine.ParseCommandFile(sCmdFile)
            Catch x As Exception
                ' Only the message survives, since Main prints nothing else.
                Throw New Exception(x.Message)
            End Try

            'Get the command file parameters into the appropriate variables
            For j = 1 To UBound(aArgs)

                Debug.WriteLine(aArgs(j).Param & "=" & aArgs(j).Value)
                sParamAdj = UCase(aArgs(j).Param)   'Uppercase parameter name

                Select Case sParamAdj
                    Case "P1", "INPUTPATH"
                        m_sInputPath = aArgs(j).Value
                    Case "GOODDIR"
                        m_sGoodDir = aArgs(j).Value
                    Case "BADDIR"
                        m_sBadDir = aArgs(j).Value
                    Case "FORMAT"
                        m_sFormat = aArgs(j).Value
                End Select
            Next j

        End If

    End Sub

    Public Sub ValidateParameters()
        'Examine the parameters and be sure that they are not obviously wrong

        Dim bGoodDirSpecified As Boolean = False
        Dim bBadDirSpecified As Boolean = False
        Dim dirinfo As IO.DirectoryInfo
        Dim iPos As Integer = 0
        Dim iPosPrevious As Integer = 0

        'Generates backslash separated directory path from PathName;
        'probably a much simpler way to do this, but this works
        iPos = InStr(m_sInputPath, "\")
        While iPos > 0
            iPosPrevious = iPos
            iPos = InStr(iPos + 1, m_sInputPath, "\")
        End While

        'At this point, m_sInputDir contains the directory name alone.
        If iPosPrevious = 0 Then m_sInputDir = ".\" Else m_sInputDir = Mid(m_sInputPath, 1, iPosPrevious)

        dirinfo = New IO.DirectoryInfo(m_sInputDir)
        If Not dirinfo.Exists Then
            Throw New Exception("Invalid input path " & m_sInputPath)
        End If
        ' FullName makes the later comparisons with GOODDIR and BADDIR use absolute paths.
        m_sInputDir = dirinfo.FullName

        If m_sGoodDir > "" Then
            'Remove quotes if present
            If m_sGoodDir.StartsWith("""") Then m_sGoodDir = m_sGoodDir.Remove(0, 1)
            If m_sGoodDir.EndsWith("""") Then m_sGoodDir = m_sGoodDir.Remove(Len(m_sGoodDir) - 1, 1)

            'Some processing not done if the directory does not exist
            m_sGoodDir = Trim(m_sGoodDir)
            If m_sGoodDir > "" Then
                dirinfo = New IO.DirectoryInfo(m_sGoodDir)
                If dirinfo.Exists Then
                    'Reformat, add trailing directory separator, as FullName of the input directory ends with it
                    m_sGoodDir = dirinfo.FullName
                    If Not m_sGoodDir.EndsWith(IO.Path.DirectorySeparatorChar) Then m_sGoodDir = m_sGoodDir & IO.Path.DirectorySeparatorChar
                    ' If the two matched, File.Exists would find the file itself, and MoveFile
                    ' would rename it with a numeric suffix in the same directory.
                    If m_sGoodDir = m_sInputDir Then
                        Throw New Exception("Good directory and input directory are the same.")
                    End If
                    bGoodDirSpecified = True
                Else
                    Throw New Exception("Invalid directory " & m_sGoodDir)
                End If
            End If
        End If

        If m_sBadDir > "" Then
            'Remove quotes if present
            If m_sBadDir.StartsWith("""") Then m_sBadDir = m_sBadDir.Remove(0, 1)
            If m_sBadDir.EndsWith("""") Then m_sBadDir = m_sBadDir.Remove(Len(m_sBadDir) - 1, 1)

            'Some processing not done if the directory does not exist
            m_sBadDir = Trim(m_sBadDir)
            If m_sBadDir > "" Then
                dirinfo = New IO.DirectoryInfo(m_sBadDir)
                If dirinfo.Exists Then
                    'Reformat, add trailing directory separator, as FullName of the input directory ends with it
                    m_sBadDir = dirinfo.FullName
                    If Not m_sBadDir.EndsWith(IO.Path.DirectorySeparatorChar) Then m_sBadDir = m_sBadDir & IO.Path.DirectorySeparatorChar
                    If m_sBadDir = m_sInputDir Then
                        Throw New Exception("Bad directory and input directory are the same.")
                    End If
                    bBadDirSpecified = True
                Else
                    Throw New Exception("Invalid directory " & m_sBadDir)
                End If
            End If
        End If

        'If only one of these is specified, throw up your hands ;>
        If bGoodDirSpecified = True And Not bBadDirSpecified Then
            Throw New Exception("Bad directory not specified.")
        ElseIf Not bGoodDirSpecified And bBadDirSpecified = True Then
            Throw New Exception("Good directory not specified.")
        ElseIf bGoodDirSpecified = True And bBadDirSpecified = True Then
            If m_sGoodDir = m_sBadDir Then
                Throw New Exception("Good directory and bad directory are the same.")
            Else
                m_bMoveFiles = True
            End If
        End If

        m_sFormat = UCase(m_sFormat)
        Select Case m_sFormat
            Case "ARS", "TROVATO"
                'Do nothing
            Case ""
                ' When FORMAT is omitted, the text format TROVATO is used.
                m_sFormat = "TROVATO"
            Case Else
                Throw New Exception("Invalid format " & m_sFormat)
        End Select
    End Sub

    Public Sub ProcessTlogFiles()

        Dim sStoreNum As String     '5-digit store number

        Dim sTlogFile As String     'Name of tlog file found

        Console.WriteLine()

        ' Dir returns only the matching file name, without its directory, so m_sInputDir supplies
        ' the path. Later calls to Dir() with no arguments continue the same search.
        sTlogFile = Dir(m_sInputPath)

        While sTlogFile > ""

            ' Characters 5 to 9 of the file name must be the store number, e.g. "TLOG01234.DAT"
            ' gives "01234" and store 1234. Files that fail this test are skipped without a
            ' message.
            sStoreNum = Mid(sTlogFile, 5, 5)

            If Is5DigitNumber(sStoreNum) Then
                Console.WriteLine("Found {0}", m_sInputDir & sTlogFile)

                If m_sFormat = "ARS" Then
                    ProcessTlogFileA(sTlogFile, CInt(sStoreNum))
                Else
                    ProcessTlogFile(sTlogFile, CInt(sStoreNum))
                End If
            End If

            'Get next file
            sTlogFile = Dir()

        End While

    End Sub

    Public Function Is5DigitNumber(ByVal TestString As String) As Boolean
        'Returns True if TestString is a 5-digit integer.
        'This is so the program can ignore other file types in the directory.

        TestString = Trim(TestString)

        ' IsNumeric alone accepts forms such as "12.50" or "-1234"; rejecting "." and "-" excludes
        ' those before CInt.
        If Len(TestString) = 5 And IsNumeric(TestString) And _
            InStr(TestString, ".") = 0 And _
            InStr(TestString, "-") = 0 Then
            Is5DigitNumber = True
        Else
            Is5DigitNumber = False
        End If

    End Function

    Public Sub ProcessTlogFile(ByVal TlogFile As String, ByVal StoreNum As Integer)
        'TlogFile represents a tlog that is formatted according to traditional
        'TCL standards (data between tabs, all data as character data delimited by carriage returns).

        Dim iFileSize As Integer
        Dim bBadTlog As Boolean = False
        Dim stm As System.IO.StreamReader
        Dim sBuff As String
        Dim sarr() As String
        Dim iLineCount As Integer = 0

        'False until proven true
        bBadTlog = False

        'Initially must have file open for input
        iFileSize = CInt(FileSystem.FileLen(m_sInputDir & TlogFile))
        ' An empty text tlog is bad without being opened.
        If iFileSize = 0 Then
            bBadTlog = True
        Else
            Try
                stm = System.IO.File.OpenText(m_sInputDir & TlogFile)
                While stm.Peek() <> -1
                    sBuff = Trim(stm.ReadLine)
                    ' Lines that are blank after trimming spaces are skipped and not counted. The
                    ' printed count includes the line that failed.
                    If sBuff > "" Then
                        iLineCount += 1
                        sarr = TabDelimRecordToArray(sBuff)
                        ' Because fields start at index 1, sarr(2) is the second tab field. A line
                        ' with fewer than two fields, or with a non-numeric second field, marks
                        ' the file bad.
                        If UBound(sarr) < 2 OrElse Not IsNumeric(sarr(2)) Then
                            'Missing or non-numeric store number field
                            bBadTlog = True
                            Exit While
                        ElseIf StoreNum <> CDbl(sarr(2)) Then
                            'look at 2nd field, compare to passed in StoreNum
                            bBadTlog = True
                            Exit While
                        End If
                    End If
                End While
            Catch x As Exception
                ' The reader is closed before rethrowing. If OpenText itself failed, stm is still
                ' Nothing and the empty handler absorbs the failed Close.
                Try
                    stm.Close()
                Catch
                End Try
                ' Only the message is kept, which is all that Main prints.
                Throw New Exception(x.Message)
            End Try

            stm.Close()
        End If

        If bBadTlog = True Then
            Console.WriteLine("Bad Tlog {0} ({1})", m_sInputDir & TlogFile, iLineCount)
            If m_bMoveFiles = True Then MoveFile(TlogFile, m_sInputDir, m_sBadDir)
        Else
            Console.WriteLine("Good Tlog {0} ({1})", m_sInputDir & TlogFile, iLineCount)
            If m_bMoveFiles = True Then MoveFile(TlogFile, m_sInputDir, m_sGoodDir)
        End If

    End Sub

    Public Sub ProcessTlogFileA(ByVal TlogFile As String, ByVal StoreNum As Integer)
        'TlogFile represents a tlog that is formatted according to the ARS specs
        'from the AS/400
        'This function needs to read data out of bytes 2-5 and test for correct store#

        Dim bSearch As Byte         'current byte being searched
        Dim bTranCount As Byte      'Number of 32-byte records in the current transaction
        Dim iFileSize As Integer    'default value crashes the file stream, "file not open"
        Dim bBadTlog As Boolean     'whether or not the tlog is good or bad
        Dim iByte As Integer        'File index, byte position currently being read
        Dim iOffset As Integer      'Byte position of the transaction being checked
        Dim iCount As Integer       'How many transactions the file contains
        Dim iLastByte As Integer    'Position of the last 32-byte record

        'Vars for the store number
        Dim bByte2 As Byte
        Dim bByte3 As Byte
        Dim bByte4 As Byte
        Dim sByte2 As String
        Dim sByte3 As String
        Dim sByte4 As String
        Dim nStoreNum As Integer

        iCount = 0
        bBadTlog = False

        'Initialize vars for the loop
        iByte = 0   '...byte offset, which is 0-based in MS Basic
        iOffset = 0

        iFileSize = CInt(FileSystem.FileLen(m_sInputDir & TlogFile))
        Debug.WriteLine("File length: " & Str(iFileSize))
        ' The file must hold a whole number of 32-byte records, and an empty file is bad.
        If iFileSize = 0 Or iFileSize Mod 32 <> 0 Then
            bBadTlog = True
        Else
            Try

                ' For a 96-byte file iLastByte is 64, the start of the third record.
                iLastByte = iFileSize - 32
                ' File number 1 is fixed, so it is closed on every path, both after the loop and
                ' in the handler, before the next file is opened.
                FileSystem.FileOpen(1, m_sInputDir & TlogFile, OpenMode.Binary, OpenAccess.Read, OpenShare.LockRead)
                ' Each pass checks one transaction whose first record starts at iByte. FileGet
                ' positions are 1-based, so every read adds 1 to the 0-based offset.
                While iByte <= iLastByte

                    ' This is saved before any read-ahead so that the bad-file report names where
                    ' the transaction starts, not where the scan stopped.
                    iOffset = iByte

                    'Check if the current byte has the transaction terminator
                    FileSystem.FileGet(1, bSearch, iByte + 1)
                    ' When the record at the current offset does not start with &H10, the code
                    ' scans ahead one 32-byte record at a time. In each try, finding &H10 within
                    ' the first 255 steps, or reaching the last record, marks the file bad; only
                    ' the 256th step may land on it. With a limit of 3, &H10 is accepted exactly
                    ' 256, 512 or 768 records past the start.
                    If bSearch <> &H10 Then
                        Dim iTries As Integer
                        For iTries = 1 To LARGE_TRAN_READ_AHEAD_LIMIT

                            'Search in chunks of 256 bytes
                            Dim iSearchMax As Integer
                            For iSearchMax = 1 To 255
                                iByte += 32
                                If iByte >= iLastByte Then
                                    bBadTlog = True
                                    Exit While
                                End If

                                FileSystem.FileGet(1, bSearch, iByte + 1)
                                If bSearch = &H10 Then
                                    bBadTlog = True
                                    Exit While
                                End If
                            Next iSearchMax

                            iByte += 32
                            If iByte > iLastByte Then
                                Exit While
                            Else
                                FileSystem.FileGet(1, bSearch, iByte + 1)
                                If bSearch = &H10 Then
                                    Exit For
                                End If
                            End If
                        Next iTries
                    End If

                    'Bytes 5-8 represent the store number.  Byte 5 always represents the error code.
                    'Bytes 6-8 represent real data here.
                    FileSystem.FileGet(1, bByte2, iByte + 5 + 1)
                    FileSystem.FileGet(1, bByte3, iByte + 6 + 1)
                    FileSystem.FileGet(1, bByte4, iByte + 7 + 1)

                    sByte2 = Convert.UnpackByte(bByte2)
                    sByte3 = Convert.UnpackByte(bByte3)
                    sByte4 = Convert.UnpackByte(bByte4)

                    ' Each unpacked byte must be two decimal digits, so a value such as "4A" or
                    ' "C8" marks the file bad before CInt sees it.
                    If Not sByte2 Like "##" Then
                        bBadTlog = True
                        Exit While
                    ElseIf Not sByte3 Like "##" Then
                        bBadTlog = True
                        Exit While
                    ElseIf Not sByte4 Like "##" Then
                        bBadTlog = True
                        Exit While
                    End If

                    ' The three unpacked pairs form the store number, e.g. "01", "23", "45" give
                    ' 1*10000 + 23*100 + 45 = 12345, which must match the number taken from the
                    ' file name.
                    nStoreNum = CInt(sByte2) * 10000 _
                        + CInt(sByte3) * 100 _
                        + CInt(sByte4)
                    If nStoreNum <> StoreNum Then
                        bBadTlog = True
                        Exit While
                    End If

                    ' The byte at offset 15 of the transaction's first record holds its record
                    ' count Mod 256, so 0 stands for 256; adding 32 times that count jumps to the
                    ' first record of the next transaction, or short of it by whole 256s, which the
                    ' read-ahead above makes up.
                    FileSystem.FileGet(1, bTranCount, iByte + 15 + 1)

                    'Any transaction in this file can be used to find the
                    'next terminator.  File is down to simple binary search
                    iByte += (32 * If(bTranCount = 0, 256, bTranCount))

                End While

                If Not bBadTlog Then
                    'The byte found after the last 32-byte chunk should be the terminator
                    'If it's not, the file file is a bad tlog
                    iByte -= 32
                    If iByte <> iLastByte Then
                        bBadTlog = True
                    Else
                        'Byte should equal 153
                        FileSystem.FileGet(1, bSearch, iByte + 1)
                        Debug.WriteLine(bSearch)
                        If bSearch <> &H99 Then
                            bBadTlog = True
                        End If
                    End If
                End If

            Catch x As Exception
                Try
                    FileSystem.FileClose(1)
                Catch
                End Try
                Throw New Exception(x.Message)
            End Try
            FileSystem.FileClose(1)
        End If

        If bBadTlog = True Then
            ' iOffset / 32 is the index of the record where the failing transaction starts; a good
            ' file reports its total record count instead.
            Console.WriteLine("Bad Tlog {0} ({1})", m_sInputDir & TlogFile, iOffset / 32)
            If m_bMoveFiles = True Then MoveFile(TlogFile, m_sInputDir, m_sBadDir)
        Else
            Console.WriteLine("Good Tlog {0} ({1})", m_sInputDir & TlogFile, iFileSize / 32)
            If m_bMoveFiles = True Then MoveFile(TlogFile, m_sInputDir, m_sGoodDir)
        End If

    End Sub

    ''' <summary>
    ''' Fields are stored from index 1 and element 0 stays Nothing, so "a&lt;tab&gt;b" gives UBound
    ''' 2 with "b" in element 2. An empty record gives UBound 0. A trailing tab adds no empty field,
    ''' but two adjacent tabs produce one.
    ''' </summary>
    Public Function TabDelimRecordToArray(ByVal TabDelimRecord As String) As String()
        'Given a tab delimited record, makes an array by cutting the tab delimited record
        'apart at the tabs.

        Dim iLastMax As Integer           'Tracks index of array
        Dim iCharPos As Integer
        Dim RecordArr(0) As String
        Dim sRecord As String

        sRecord = TabDelimRecord
        Do While sRecord > ""
            iCharPos = InStr(sRecord, vbTab)
            If iCharPos = 0 Then
                iLastMax += 1               'Increment array index, next array element
                ReDim Preserve RecordArr(iLastMax)
                RecordArr(iLastMax) = sRecord
                Debug.WriteLine(sRecord)
                sRecord = ""
            Else
                Dim sField As String    'Field is temp string containing each segment of tab-delimited scan data
                sField = Mid(sRecord, 1, iCharPos - 1)
                sRecord = Mid(sRecord, iCharPos + 1)
                iLastMax += 1           'Increment array index, next array element
                ReDim Preserve RecordArr(iLastMax)
                RecordArr(iLastMax) = sField
                Debug.WriteLine(sField)
            End If
        Loop

        'Be sure to return the array, ya?
        Return RecordArr

    End Function

    Public Sub MoveFile(ByVal FileName As String, ByVal InputDir As String, ByVal OutputDir As String)
        'Responsible for moving a tlog to its destination

        Dim bFileMoved As Boolean = False
        Dim sComputedFilePath As String
        Dim i As Integer
        Dim sExtension As String

        If Not InputDir.EndsWith("\") Then InputDir = InputDir & "\"
        If Not OutputDir.EndsWith("\") Then OutputDir = OutputDir & "\"
        If FileName.EndsWith(".") Then FileName.Remove(Len(FileName), 1)

        'InputDir will already be fully qualified but FileName may not be.
        'Rename FileName and OutputDir to be fully qualified filepaths
        InputDir = InputDir & FileName
        OutputDir = OutputDir & FileName

        'Try it without the extensions
        If File.Exists(OutputDir) = False Then
            File.Move(InputDir, OutputDir)
            bFileMoved = True
        Else
            'Append numerical extension values to the assumed sequence.
            'Extensions of .000-.999 are checked.
            For i = 0 To 999
                'If file already exists, append an extension...which is typically just a low-digit
                'sequence number, prepended by "."
                If i < 10 Then
                    sExtension = ".00" & Trim(Str(i))
                ElseIf i < 100 Then
                    sExtension = ".0" & Trim(Str(i))
                Else
                    sExtension = "." & Trim(Str(i))
                End If

                sComputedFilePath = OutputDir & sExtension

                If File.Exists(sComputedFilePath) = False Then
                    File.Move(InputDir, sComputedFilePath)
                    bFileMoved = True
                    Exit For
                End If
            Next i

        End If

        If bFileMoved = True Then
            ' sExtension is still Nothing when no suffix was needed, so the plain target path is
            ' printed.
            Console.WriteLine("Moved {0} to {1}", InputDir, OutputDir & sExtension)
        Else
            Throw New Exception("Could not move file " & InputDir & " to " & OutputDir)
        End If

    End Sub

    Sub Usage()
        Console.WriteLine("Checks tlogs for correct store number.")
        Console.WriteLine()
        Console.WriteLine("Usage:")
        Console.WriteLine("CHECKTLOGS [INPUTPATH=]filepath [FORMAT=TROVATO|ARS]")
        Console.WriteLine("   [GOODDIR=dirname2 BADDIR=dirname3]")
        Console.WriteLine("CHECKTLOGS [CMDFILE=textfile]")
        Console.WriteLine()
        Console.WriteLine("  [INPUTPATH]=filepath   Path of the tlog files to be checked.")
        Console.WriteLine("                         The parameter name INPUTPATH need only be")
        Console.WriteLine("                         specified if a command file is used.")
        Console.WriteLine("  [FORMAT=TROVATO|ARS]   Specifies the tlog format.  TROVATO is the default.")
        Console.WriteLine()
        Console.WriteLine("  [GOODDIR=dirname2      Specifies directories in which to move tlog files")
        Console.WriteLine("    BADDIR=dirname3]     that pass or fail the check.  dirname1, dirname2,")
        Console.WriteLine("                         and dirname3 cannot be the same directory.")
        Console.WriteLine("  [CMDFILE=textfile]     Path to a text file containing command-line")
        Console.WriteLine("                         arguments.")
    End Sub

End Module
