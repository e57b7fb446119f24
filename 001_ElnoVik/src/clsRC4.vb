''' <summary>
''' Implements the RC4 stream cipher over strings. RC4 calls RC4Init to rebuild the key and sbox
''' arrays from the key string, then for each character advances the keystream state and XORs the
''' character code with the next keystream byte. Because the schedule is rebuilt on every call,
''' applying RC4 again with the same key restores the input.
''' </summary>
Public Class clsRC4
    Dim key(255) As Integer
    Dim sbox(255) As Integer
    Private Sub RC4Init(ByVal sP As String)
        Dim i, j As Integer
        Dim nLen As Long
        Dim nTemp As Integer = 0

        i = 0
        j = 0
        nLen = 0

        nLen = Len(sP)

        For i = 0 To 255
            ' The key repeats cyclically, so a 3-character key fills key with its characters
            ' 1,2,3,1,2,3 and so on.
            key(i) = Asc(Mid$(sP, (i Mod nLen) + 1, 1))
            sbox(i) = i
        Next i

        j = 0
        For i = 0 To 255
            j = (j + sbox(i) + key(i)) Mod 256
            nTemp = sbox(i)
            sbox(i) = sbox(j)
            sbox(j) = nTemp
        Next i
    End Sub

    Public Function RC4(ByVal txtin As String, ByVal fwsitekey As String) As String
        Dim i, j, t, x As Integer
        Dim temp As Long
        Dim ch As Integer
        Dim keystr As String
        Dim cipherby As String
        Dim cipherTxt As String
        i = 0 : j = 0 : t = 0 : x = 0 : temp = 0
        cipherTxt = "" : cipherby = "" : keystr = ""
        j = 0 : t = 0

        cipherby = fwsitekey

        Call RC4Init(cipherby)

        For i = 1 To Len(txtin)
            j = (j + 1) Mod 256
            t = (t + sbox(j)) Mod 256
            x = sbox(j)
            sbox(j) = sbox(t)
            sbox(t) = x
            temp = sbox((sbox(j) + sbox(t)) Mod 256)
            ch = Asc(Mid$(txtin, i, 1)) Xor temp
            cipherTxt = cipherTxt & Chr(ch)

        Next i
        RC4 = cipherTxt
    End Function
End Class
