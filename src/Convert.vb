''' <summary>
''' Converts between bytes and the values they encode. It turns a byte into a two-digit hex string
''' and back, reads big-endian pairs and quads of bytes as signed or unsigned integers, and maps a
''' string of character codes to readable text through a fixed table. Each function stands alone,
''' works only on its arguments and keeps no state, so they can be called in any order. The
''' multi-byte readers treat Byte1 as the most significant byte.
''' </summary>
Module Convert
    ''' <summary>
    ''' Builds two uppercase hex digits from the high and low four bits, so the result is always two
    ''' characters with any leading zero kept. For 171, 171 \ 16 is 10, giving A, and 171 Mod 16 is
    ''' 11, giving B, so the result is AB.
    ''' </summary>
    Public Function UnpackByte(ByVal bData As Byte) As String
        'returns hex displayed as string value
        Dim sData As String

        Select Case bData \ 16
            Case 0 : sData = "0"
            Case 1 : sData = "1"
            Case 2 : sData = "2"
            Case 3 : sData = "3"
            Case 4 : sData = "4"
            Case 5 : sData = "5"
            Case 6 : sData = "6"
            Case 7 : sData = "7"
            Case 8 : sData = "8"
            Case 9 : sData = "9"
            Case 10 : sData = "A"
            Case 11 : sData = "B"
            Case 12 : sData = "C"
            Case 13 : sData = "D"
            Case 14 : sData = "E"
            Case 15 : sData = "F"
        End Select

        Select Case bData Mod 16
            Case 0 : UnpackByte = sData & "0"
            Case 1 : UnpackByte = sData & "1"
            Case 2 : UnpackByte = sData & "2"
            Case 3 : UnpackByte = sData & "3"
            Case 4 : UnpackByte = sData & "4"
            Case 5 : UnpackByte = sData & "5"
            Case 6 : UnpackByte = sData & "6"
            Case 7 : UnpackByte = sData & "7"
            Case 8 : UnpackByte = sData & "8"
            Case 9 : UnpackByte = sData & "9"
            Case 10 : UnpackByte = sData & "A"
            Case 11 : UnpackByte = sData & "B"
            Case 12 : UnpackByte = sData & "C"
            Case 13 : UnpackByte = sData & "D"
            Case 14 : UnpackByte = sData & "E"
            Case 15 : UnpackByte = sData & "F"
        End Select
    End Function

    ''' <summary>
    ''' Reverses UnpackByte for one byte. Surrounding spaces are trimmed, empty input counts as 00,
    ''' a single digit is padded on the left, and longer input is cut to its first two characters,
    ''' so "1AB" gives 26. A character that is not a hex digit makes CInt fail with an exception.
    ''' </summary>
    Public Function PackByte(ByVal sData As String) As Byte
        'returns hex represented by displayed hex string
        sData = Trim(sData)
        If Len(sData) = 0 Then
            sData = "00"
        ElseIf Len(sData) = 1 Then
            sData = "0" & sData
        Else
            sData = Left(sData, 2)
        End If
        ' Each digit is parsed alone as a &H literal, so the sum stays within 0 to 255 and fits
        ' the Byte result; "0f" gives 0 * 16 + 15 = 15.
        PackByte = CInt("&H" & Left(sData, 1)) * 16 + CInt("&H" & Mid(sData, 2, 1))
    End Function

    'The following functions return a numeric value based upon bytes passed in.
    Public Function EBDtoSignedInt(ByVal Byte1 As Byte, ByVal Byte2 As Byte) As Integer
        'returns signed integer (short in VB & IBM terms)
        Dim tNum As Integer

        ' Byte1 widens to Integer before the multiply, so the unsigned value 0 to 65535 forms
        ' without overflow. Values above 32767 are read as two's complement by subtracting 65536:
        ' bytes 255 and 254 give 65534, which becomes -2.
        tNum = Byte1 * 256 + Byte2
        If tNum > 32767 Then
            tNum = tNum - 65536
        End If

        Return (tNum)
    End Function
    ''' <summary>
    ''' The first two bytes form a signed high half and the last two an unsigned low half. For bytes
    ''' 255, 255, 255, 255 the high half 65535 becomes -1, and -1 * 65536 + 65535 gives -1.
    ''' </summary>
    Public Function EBDtoLong(ByVal Byte1 As Byte, ByVal Byte2 As Byte, ByVal Byte3 As Byte, ByVal Byte4 As Byte) As Long
        'returns signed long integer
        Dim tNum1 As Double
        Dim tNum2 As Long

        tNum1 = Byte1 * 256 + Byte2
        If tNum1 > 32767 Then
            tNum1 = tNum1 - 65536
        End If
        ' tNum1 is a Double, so the product is computed in floating point and cannot overflow;
        ' every result is a whole number within 32 bits, so storing it in a Long is exact.
        tNum2 = tNum1 * 65536 + Byte3 * 256 + Byte4

        Return (tNum2)
    End Function
    ''' <summary>
    ''' Same big-endian pair as EBDtoSignedInt without the sign step, so the result runs from 0 to
    ''' 65535; bytes 255 and 254 give 65534.
    ''' </summary>
    Public Function EBDtoInt(ByVal Byte1 As Byte, ByVal Byte2 As Byte) As Integer
        'returns unsigned integer
        Dim tNum As Integer

        tNum = Byte1 * 256 + Byte2

        Return (tNum)
    End Function
    ''' <summary>
    ''' Both halves are unsigned and the result is a Double, which holds every value up to
    ''' 4294967295 exactly; bytes 255, 255, 255, 255 give 65535 * 65536 + 65535 = 4294967295.
    ''' </summary>
    Public Function EBDtoULong_DBL(ByVal Byte1 As Byte, ByVal Byte2 As Byte, ByVal Byte3 As Byte, ByVal Byte4 As Byte) As Double
        'returns unsigned long integer
        Dim tNum1 As Double
        Dim tNum2 As Double

        tNum1 = Byte1 * 256 + Byte2
        tNum2 = tNum1 * 65536 + Byte3 * 256 + Byte4

        Return (tNum2)
    End Function

    ''' <summary>
    ''' Each character's code, taken with Asc, is mapped through the table below. The mapping is
    ''' many-to-one: 0 and 64 both give a space, 79 and 106 both give |, 139 and 192 both give {,
    ''' 155 and 208 both give }, and 75 gives the same period as unlisted codes, so the output
    ''' cannot be turned back into the input. Because the result builds in the return variable, an
    ''' empty input returns Nothing rather than an empty string.
    ''' </summary>
    Public Function EBDtoASC(ByVal sData As String) As String
        Dim i As Long

        For i = 1 To Len(sData)
            Select Case Asc(Mid(sData, i, 1))
                Case 0, 64 : EBDtoASC = EBDtoASC & " "
                Case 75 : EBDtoASC = EBDtoASC & "."
                Case 76 : EBDtoASC = EBDtoASC & "<"
                Case 77 : EBDtoASC = EBDtoASC & "("
                Case 78 : EBDtoASC = EBDtoASC & "+"
                Case 79 : EBDtoASC = EBDtoASC & "|"
                Case 80 : EBDtoASC = EBDtoASC & "&"
                Case 90 : EBDtoASC = EBDtoASC & "!"
                Case 91 : EBDtoASC = EBDtoASC & "$"
                Case 92 : EBDtoASC = EBDtoASC & "*"
                Case 93 : EBDtoASC = EBDtoASC & ")"
                Case 94 : EBDtoASC = EBDtoASC & ";"
                Case 95 : EBDtoASC = EBDtoASC & "^"
                Case 96 : EBDtoASC = EBDtoASC & "-"
                Case 97 : EBDtoASC = EBDtoASC & "/"
                Case 106 : EBDtoASC = EBDtoASC & "|"
                Case 107 : EBDtoASC = EBDtoASC & ","
                Case 108 : EBDtoASC = EBDtoASC & "%"
                Case 109 : EBDtoASC = EBDtoASC & "_"
                Case 110 : EBDtoASC = EBDtoASC & ">"
                Case 111 : EBDtoASC = EBDtoASC & "?"
                Case 121 : EBDtoASC = EBDtoASC & "`"
                Case 122 : EBDtoASC = EBDtoASC & ":"
                Case 123 : EBDtoASC = EBDtoASC & "#"
                Case 124 : EBDtoASC = EBDtoASC & "@"
                Case 125 : EBDtoASC = EBDtoASC & "'"
                Case 126 : EBDtoASC = EBDtoASC & "="
                Case 127 : EBDtoASC = EBDtoASC & """"
                Case 129 : EBDtoASC = EBDtoASC & "a"
                Case 130 : EBDtoASC = EBDtoASC & "b"
                Case 131 : EBDtoASC = EBDtoASC & "c"
                Case 132 : EBDtoASC = EBDtoASC & "d"
                Case 133 : EBDtoASC = EBDtoASC & "e"
                Case 134 : EBDtoASC = EBDtoASC & "f"
                Case 135 : EBDtoASC = EBDtoASC & "g"
                Case 136 : EBDtoASC = EBDtoASC & "h"
                Case 137 : EBDtoASC = EBDtoASC & "i"
                Case 139 : EBDtoASC = EBDtoASC & "{"
                Case 145 : EBDtoASC = EBDtoASC & "j"
                Case 146 : EBDtoASC = EBDtoASC & "k"
                Case 147 : EBDtoASC = EBDtoASC & "l"
                Case 148 : EBDtoASC = EBDtoASC & "m"
                Case 149 : EBDtoASC = EBDtoASC & "n"
                Case 150 : EBDtoASC = EBDtoASC & "o"
                Case 151 : EBDtoASC = EBDtoASC & "p"
                Case 152 : EBDtoASC = EBDtoASC & "q"
                Case 153 : EBDtoASC = EBDtoASC & "r"
                Case 155 : EBDtoASC = EBDtoASC & "}"
                Case 161 : EBDtoASC = EBDtoASC & "~"
                Case 162 : EBDtoASC = EBDtoASC & "s"
                Case 163 : EBDtoASC = EBDtoASC & "t"
                Case 164 : EBDtoASC = EBDtoASC & "u"
                Case 165 : EBDtoASC = EBDtoASC & "v"
                Case 166 : EBDtoASC = EBDtoASC & "w"
                Case 167 : EBDtoASC = EBDtoASC & "x"
                Case 168 : EBDtoASC = EBDtoASC & "y"
                Case 169 : EBDtoASC = EBDtoASC & "z"
                Case 173 : EBDtoASC = EBDtoASC & "["
                Case 189 : EBDtoASC = EBDtoASC & "]"
                Case 192 : EBDtoASC = EBDtoASC & "{"
                Case 193 : EBDtoASC = EBDtoASC & "A"
                Case 194 : EBDtoASC = EBDtoASC & "B"
                Case 195 : EBDtoASC = EBDtoASC & "C"
                Case 196 : EBDtoASC = EBDtoASC & "D"
                Case 197 : EBDtoASC = EBDtoASC & "E"
                Case 198 : EBDtoASC = EBDtoASC & "F"
                Case 199 : EBDtoASC = EBDtoASC & "G"
                Case 200 : EBDtoASC = EBDtoASC & "H"
                Case 201 : EBDtoASC = EBDtoASC & "I"
                Case 208 : EBDtoASC = EBDtoASC & "}"
                Case 209 : EBDtoASC = EBDtoASC & "J"
                Case 210 : EBDtoASC = EBDtoASC & "K"
                Case 211 : EBDtoASC = EBDtoASC & "L"
                Case 212 : EBDtoASC = EBDtoASC & "M"
                Case 213 : EBDtoASC = EBDtoASC & "N"
                Case 214 : EBDtoASC = EBDtoASC & "O"
                Case 215 : EBDtoASC = EBDtoASC & "P"
                Case 216 : EBDtoASC = EBDtoASC & "Q"
                Case 217 : EBDtoASC = EBDtoASC & "R"
                Case 224 : EBDtoASC = EBDtoASC & "\"
                Case 226 : EBDtoASC = EBDtoASC & "S"
                Case 227 : EBDtoASC = EBDtoASC & "T"
                Case 228 : EBDtoASC = EBDtoASC & "U"
                Case 229 : EBDtoASC = EBDtoASC & "V"
                Case 230 : EBDtoASC = EBDtoASC & "W"
                Case 231 : EBDtoASC = EBDtoASC & "X"
                Case 232 : EBDtoASC = EBDtoASC & "Y"
                Case 233 : EBDtoASC = EBDtoASC & "Z"
                Case 240 : EBDtoASC = EBDtoASC & "0"
                Case 241 : EBDtoASC = EBDtoASC & "1"
                Case 242 : EBDtoASC = EBDtoASC & "2"
                Case 243 : EBDtoASC = EBDtoASC & "3"
                Case 244 : EBDtoASC = EBDtoASC & "4"
                Case 245 : EBDtoASC = EBDtoASC & "5"
                Case 246 : EBDtoASC = EBDtoASC & "6"
                Case 247 : EBDtoASC = EBDtoASC & "7"
                Case 248 : EBDtoASC = EBDtoASC & "8"
                Case 249 : EBDtoASC = EBDtoASC & "9"
                ' Every unlisted code, including all codes from 1 to 63, becomes a period.
                Case Else : EBDtoASC = EBDtoASC & "."
            End Select
        Next i
    End Function

End Module
