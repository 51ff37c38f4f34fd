' Maps a single character to a fixed number through a hard-coded lookup table, as a shared Friend
' member of the partial AllCRFunctions class. Letters A to Z, the digits and many punctuation
' marks each have their own value, and anything else yields 999. The function keeps no state, so
' calls need no particular order.
Imports Microsoft.VisualBasic
Imports System.Data.SqlClient
Imports System.Web.UI
Imports TSHAK.Components
Imports TSHAK.Components.SecurityUtility
Partial Public Class AllCRFunctions


#Region "ABCs"

    ''' <summary>
    ''' The Double return type holds only whole numbers here, and every listed value lies between
    ''' 115 and 571.
    ''' </summary>
    Friend Shared Function LettertoNumber(ByVal WhichLetter As String) As Double

        ' The value compared is TU's result, not the raw argument, and each Case tests against a
        ' one-character string, so a result of any other length always reaches Case Else.
        Select Case TU(WhichLetter)
            ' Select Case stops at the first matching branch, so a TU result of "A" returns 116
            ' and no further cases are checked.
            Case "A"
                Return 116
            Case "B"
                Return 237
            Case "C"
                Return 357
            Case "D"
                Return 413
            Case "E"
                Return 547
            Case "F"
                Return 168
            Case "G"
                Return 263
            Case "H"
                Return 348
            Case "I"
                Return 456
            Case "J"
                Return 527
            Case "K"
                Return 121
            Case "L"
                Return 246
            Case "M"
                Return 376
            Case "N"
                Return 412
            Case "O"
                Return 533
            Case "P"
                Return 126
            Case "Q"
                Return 258
            Case "R"
                Return 322
            Case "S"
                Return 423
            Case "T"
                Return 538
            Case "U"
                Return 162
            Case "V"
                Return 211
            Case "W"
                Return 364
            Case "X"
                Return 455
            Case "Y"
                Return 566
            Case "Z"
                Return 150
            ' Digits are matched as text characters, not numbers, so "1" returns 236 rather than
            ' anything derived from one.
            Case "1"
                Return 236
            Case "2"
                Return 335
            Case "3"
                Return 445
            Case "4"
                Return 560
            Case "5"
                Return 177
            Case "6"
                Return 228
            Case "7"
                Return 359
            Case "8"
                Return 417
            Case "9"
                Return 518
            Case "0"
                Return 139
            ' Each punctuation mark is listed individually, so a symbol without its own Case, such
            ' as a space, falls through to 999.
            Case "!"
                Return 234
            Case "@"
                Return 369
            Case "#"
                Return 449
            Case "$"
                Return 565
            Case "%"
                Return 129
            Case "^"
                Return 214
            Case "&"
                Return 361
            Case "*"
                Return 443
            Case "("
                Return 571
            Case ")"
                Return 151
            Case "`"
                Return 275
            Case "~"
                Return 372
            Case "<"
                Return 444
            Case ">"
                Return 524
            Case "."
                Return 115
            Case ","
                Return 240
            Case "/"
                Return 331
            Case "?"
                Return 470
            Case ";"
                Return 552
            Case ":"
                Return 167
            Case "{"
                Return 230
            Case "}"
                Return 342
            Case "["
                Return 420
            Case "]"
                Return 554
            Case "\"
                Return 174
            Case "|"
                Return 253
            Case "-"
                Return 373
            Case "_"
                Return 432
            Case "="
                Return 525
            Case "+"
                Return 119
            Case "'"
                Return 241
            ' 999 lies above the highest mapped value, 571, so callers can tell an unmatched
            ' character apart from a real entry.
            Case Else
                Return 999

        End Select
    End Function
#End Region

End Class
