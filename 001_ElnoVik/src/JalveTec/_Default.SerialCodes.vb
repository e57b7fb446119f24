' Converts single characters to two-digit code strings and back, as one partial piece of the page
' class _Default. A single Select Case table pairs each character with its code, so one function
' serves both directions: a case matches either member of the pair, and the Boolean argument picks
' which member is returned. The function keeps no state, so calls may come in any order and one
' call handles exactly one character or one code.
Imports System.Web.UI
Imports System
Imports System.Net.Mail
Imports System.TimeSpan
Imports System.Double
Imports System.Web.Security.AntiXss
Imports Microsoft.VisualBasic.CompilerServices
Imports Microsoft.VisualBasic
Namespace JalveTec
Partial Public Class _Default

    ''' <summary>
    ''' Callers encoding text must call this once per character and join the results; decoding needs
    ''' the input split into two-character chunks first. A result of "" means the input matched no
    ''' row, so callers cannot tell a missing entry from a deliberate blank.
    ''' </summary>
    Public Function GetNumbers(ByVal strLetter As String, ByVal toSerial As Boolean) As String

        ' UCase folds lowercase letters onto the uppercase rows, so "a" and "A" both encode to
        ' "89". Decoding always gives the uppercase letter, which means lowercase input does not
        ' survive a round trip.
        Select Case UCase(strLetter)
            ' Each Case lists the character and its code, so the same row answers both lookups.
            ' For example, GetNumbers("1", True) returns "59", and GetNumbers("59", False) returns
            ' "1". Passing "59" with toSerial True still returns "59", because the code side
            ' matches and the True branch is chosen.
            Case "1", "59"
                ' IIf evaluates both of its arguments and returns Object, so CStr is needed to
                ' hand back a String. Both arguments here are constants, so evaluating both has no
                ' side effects.
                Return CStr(IIf(toSerial, "59", "1"))
            Case "2", "65"
                Return CStr(IIf(toSerial, "65", "2"))
            Case "3", "61"
                Return CStr(IIf(toSerial, "61", "3"))
            Case "4", "62"
                Return CStr(IIf(toSerial, "62", "4"))
            Case "5", "63"
                Return CStr(IIf(toSerial, "63", "5"))
            Case "6", "64"
                Return CStr(IIf(toSerial, "64", "6"))
            Case "7", "60"
                Return CStr(IIf(toSerial, "60", "7"))
            Case "8", "66"
                Return CStr(IIf(toSerial, "66", "8"))
            Case "9", "70"
                Return CStr(IIf(toSerial, "70", "9"))
            Case "0", "68"
                Return CStr(IIf(toSerial, "68", "0"))
            ' Letter rows start here; the codes do not follow alphabetical order. For example, "B"
            ' gives "83" and "C" gives "86", so no code can be computed from its neighbours and
            ' any edit must change both the character and its code on the same row.
            Case "A", "89"
                Return CStr(IIf(toSerial, "89", "A"))
            Case "B", "83"
                Return CStr(IIf(toSerial, "83", "B"))
            Case "C", "86"
                Return CStr(IIf(toSerial, "86", "C"))
            Case "D", "81"
                Return CStr(IIf(toSerial, "81", "D"))
            Case "E", "84"
                Return CStr(IIf(toSerial, "84", "E"))
            Case "F", "88"
                Return CStr(IIf(toSerial, "88", "F"))
            Case "G", "90"
                Return CStr(IIf(toSerial, "90", "G"))
            Case "H", "92"
                Return CStr(IIf(toSerial, "92", "H"))
            Case "I", "91"
                Return CStr(IIf(toSerial, "91", "I"))
            Case "J", "10"
                Return CStr(IIf(toSerial, "10", "J"))
            Case "K", "11"
                Return CStr(IIf(toSerial, "11", "K"))
            Case "L", "94"
                Return CStr(IIf(toSerial, "94", "L"))
            Case "M", "13"
                Return CStr(IIf(toSerial, "13", "M"))
            Case "N", "80"
                Return CStr(IIf(toSerial, "80", "N"))
            Case "O", "15"
                Return CStr(IIf(toSerial, "15", "O"))
            Case "P", "16"
                Return CStr(IIf(toSerial, "16", "P"))
            Case "Q", "79"
                Return CStr(IIf(toSerial, "79", "Q"))
            Case "R", "18"
                Return CStr(IIf(toSerial, "18", "R"))
            Case "S", "93"
                Return CStr(IIf(toSerial, "93", "S"))
            Case "T", "78"
                Return CStr(IIf(toSerial, "78", "T"))
            Case "U", "21"
                Return CStr(IIf(toSerial, "21", "U"))
            Case "V", "22"
                Return CStr(IIf(toSerial, "22", "V"))
            Case "W", "77"
                Return CStr(IIf(toSerial, "77", "W"))
            Case "X", "24"
                Return CStr(IIf(toSerial, "24", "X"))
            Case "Y", "25"
                Return CStr(IIf(toSerial, "25", "Y"))
            Case "Z", "26"
                Return CStr(IIf(toSerial, "26", "Z"))
            ' Punctuation rows reuse the same pattern, so any one of these characters also maps to
            ' and from a single two-digit string.
            Case "~", "27"
                Return CStr(IIf(toSerial, "27", "~"))
            Case "`", "28"
                Return CStr(IIf(toSerial, "28", "`"))
            Case "!", "29"
                Return CStr(IIf(toSerial, "29", "!"))
            Case "@", "76"
                Return CStr(IIf(toSerial, "76", "@"))
            Case "#", "95"
                Return CStr(IIf(toSerial, "95", "#"))
            Case "$", "32"
                Return CStr(IIf(toSerial, "32", "$"))
            Case "%", "33"
                Return CStr(IIf(toSerial, "33", "%"))
            Case "^", "34"
                Return CStr(IIf(toSerial, "34", "^"))
            Case "&", "35"
                Return CStr(IIf(toSerial, "35", "&"))
            Case "*", "98"
                Return CStr(IIf(toSerial, "98", "*"))
            Case "(", "37"
                Return CStr(IIf(toSerial, "37", "("))
            Case ")", "38"
                Return CStr(IIf(toSerial, "38", ")"))
            Case "_", "73"
                Return CStr(IIf(toSerial, "73", "_"))
            Case "-", "40"
                Return CStr(IIf(toSerial, "40", "-"))
            Case "+", "41"
                Return CStr(IIf(toSerial, "41", "+"))
            Case "=", "72"
                Return CStr(IIf(toSerial, "72", "="))
            Case "{", "97"
                Return CStr(IIf(toSerial, "97", "{"))
            Case "[", "44"
                Return CStr(IIf(toSerial, "44", "["))
            Case "}", "45"
                Return CStr(IIf(toSerial, "45", "}"))
            Case "]", "96"
                Return CStr(IIf(toSerial, "96", "]"))
            Case "|", "47"
                Return CStr(IIf(toSerial, "47", "|"))
            Case "\", "99"
                Return CStr(IIf(toSerial, "99", "\"))
            Case ":", "49"
                Return CStr(IIf(toSerial, "49", ":"))
            Case ";", "50"
                Return CStr(IIf(toSerial, "50", ";"))
            ' Chr(34) is the double-quote character, written this way because a bare quote cannot
            ' sit inside a VB string literal. Its row works like the others: code "51".
            Case Chr(34), "51"
                Return CStr(IIf(toSerial, "51", Chr(34)))
            Case "'", "52"
                Return CStr(IIf(toSerial, "52", "'"))
            Case "<", "53"
                Return CStr(IIf(toSerial, "53", "<"))
            Case ",", "54"
                Return CStr(IIf(toSerial, "54", ","))
            Case ">", "55"
                Return CStr(IIf(toSerial, "55", ">"))
            Case ".", "56"
                Return CStr(IIf(toSerial, "56", "."))
            Case "?", "57"
                Return CStr(IIf(toSerial, "57", "?"))
            Case "/", "58"
                Return CStr(IIf(toSerial, "58", "/"))
            ' The space character has its own code, "12", so spaces between words are kept rather
            ' than dropped to "".
            Case " ", "12"
                Return CStr(IIf(toSerial, "12", " "))
            ' Empty input, multi-character text other than a listed code, and any character
            ' missing from the table all end here and return an empty string rather than raising
            ' an error.
            Case Else
                Return ""
        End Select
    End Function

End Class
End Namespace
