''' <summary>
''' Implements the RC4 stream cipher. RC4 first calls RC4Init, which fills the shared key and sbox
''' arrays from fwsitekey, so each call starts from a fresh schedule and the keystream depends only
''' on the key; RC4 then keeps swapping sbox and XORs each character code of txtin with the next
''' keystream byte.
''' </summary>
Public Class clsRC4

    Dim key(255) As Integer
    Dim sbox(255) As Integer

    Private Sub RC4Init(ByVal sP As String)

        Dim i As Integer = 0
        Dim j As Integer = 0
        Dim tempSwap As Integer = 0
        Dim kLen As Long = 0

        kLen = Len(sP)
        For i = 0 To 255
            ' The key is repeated cyclically to fill 256 entries: a 5-character key gives key(5) =
            ' key(0).
            key(i) = Asc(Mid(sP, i Mod kLen + 1, 1))
            sbox(i) = i
        Next

        For i = 0 To 255

            j = (j + sbox(i) + key(i)) Mod 256

            tempSwap = sbox(i)
            sbox(i) = sbox(j)
            sbox(j) = tempSwap

        Next

    End Sub

    Function RC4(ByVal txtin As String, ByVal fwsitekey As String) As String

        Dim a As Integer = 0
        Dim i As Integer = 0
        Dim j As Integer = 0
        Dim cipherby As Integer = 0
        Dim tempSwap As Integer = 0
        Dim y As Long = 0
        Dim result As String = ""
        Dim strin As String = ""

        i = 0
        j = 0
        strin = fwsitekey
        RC4Init(strin)

        For a = 1 To Len(txtin)
            i = (i + 1) Mod 256

            j = (j + sbox(i)) Mod 256


            tempSwap = sbox(i)
            sbox(i) = sbox(j)
            sbox(j) = tempSwap

            y = sbox((sbox(i) + sbox(j)) Mod 256)
            cipherby = Asc(Mid(txtin, a, 1)) Xor y

            result = result & Chr(cipherby)
        Next a

        RC4 = result

    End Function

End Class
