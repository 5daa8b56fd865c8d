Imports System
Imports System.Text
Imports System.IO
Imports System.Security.Cryptography
''' <summary>
''' Provides two string ciphers: EncryptData and DecryptData use DES with a length prefix and Base64
''' text, while DoLegacyEncrypt and DoLegacyDecrypt use gf_crypt, a chained add-and-XOR cipher
''' written as hex.
''' </summary>
Public Class clsBRINOMEXEncryption
#Region " Constants: "
    Public Enum Provider
        DES
        RC2
        Rijndael
        TripleDES
    End Enum

    ''' <summary>
    ''' Eight bytes each, the size DES takes for key and IV; both methods reassign them on every
    ''' call.
    ''' </summary>
    Shared m_Key() As Byte = New Byte(7) {}
    Shared m_IV() As Byte = New Byte(7) {}

#Region " Encryption: "
    ''' <summary>
    ''' An empty string returns empty, and text over the limit returns an error message instead of
    ''' throwing, so callers must tell that message from real Base64 output.
    ''' </summary>
    Public Shared Function EncryptData(ByVal strData As String) As String
        ' 92160 characters, which also keeps the length within the five-digit prefix.
        Const cMaxLen As Integer = 90 * 1024
        Dim sRtn As String
        If strData.Length <= 0 Then
            Return ""
        End If
        If strData.Length > cMaxLen Then
            Return "Error. Data String too large. Keep within 90Kb."
        Else
            m_Key = System.Text.Encoding.ASCII.GetBytes("CHANGEME")
            m_IV = System.Text.Encoding.ASCII.GetBytes("CHANGEME")
            ' Pads the length to five digits ahead of the text, e.g. "abc" becomes "00003abc";
            ' DecryptData reads these five digits to cut the text back out.
            strData = String.Format("{0,5:00000}", strData.Length) + Convert.ToString(strData)
            Dim i As Integer
            Dim base64Str As String
            Dim byteData As Byte() = System.Text.Encoding.UTF8.GetBytes(strData)
            Dim dct As New DESCryptoServiceProvider()
            Dim cdt As ICryptoTransform = dct.CreateEncryptor(m_Key, m_IV)
            Dim msIn As New MemoryStream(byteData)
            Dim csIn As New CryptoStream(msIn, cdt, CryptoStreamMode.Read)
            Dim msOut As New MemoryStream()
            Dim bytIn As Byte() = New Byte(1023) {}
            i = 0
            Do
                i = csIn.Read(bytIn, 0, 1024)
                If i <> 0 Then msOut.Write(bytIn, 0, i)
            Loop Until i <= 0
            If msOut.Length = 0 Then
                base64Str = ""
            Else
                ' GetBuffer can be longer than the data written, so the Base64 is cut to
                ' msOut.Length.
                base64Str = Convert.ToBase64String(msOut.GetBuffer(), 0, Convert.ToInt32(msOut.Length))
            End If
            sRtn = base64Str
            Return sRtn
        End If
    End Function
#End Region

#Region " Decryption: "
    ''' <summary>
    ''' Reverses EncryptData: Base64 decode, DES decrypt, UTF-8 decode, then strip the prefix; bad
    ''' Base64 or any later failure returns a fixed error message, not an exception.
    ''' </summary>
    Public Shared Function DecryptData(ByVal strData As String) As String
        Dim LenDataVal As Integer
        Dim StoreVal As String
        If strData.Length <= 0 Then
            Return ""
        End If
        m_Key = System.Text.Encoding.ASCII.GetBytes("CHANGEME")
        m_IV = System.Text.Encoding.ASCII.GetBytes("CHANGEME")
        Dim dct As New DESCryptoServiceProvider()
        Dim cdt As ICryptoTransform = dct.CreateDecryptor(m_Key, m_IV)
        Dim msOut As New MemoryStream()
        Dim csOut As New CryptoStream(msOut, cdt, CryptoStreamMode.Write)

        Dim abytIn As Byte() = New Byte(strData.Length - 1) {}
        Try
            abytIn = Convert.FromBase64CharArray(strData.ToCharArray(), 0, strData.Length)
        Catch ex As Exception
            Return "Error. Input Data is not base64 encoded."
        End Try
        Dim i As Long = 0
        Dim l As Long = strData.Length
        Try
            Do While abytIn.Length > i
                csOut.Write(abytIn, CType(i, Integer), CType((abytIn.Length - i), Integer))
                i = msOut.Length
            Loop
            StoreVal = System.Text.Encoding.UTF8.GetString(msOut.GetBuffer(), 0, CType(msOut.Length, Integer))
            ' The first five characters are the length EncryptData wrote; a prefix that does not
            ' parse or a length past the text throws and yields the decrypt error message.
            LenDataVal = Convert.ToInt32(StoreVal.Substring(0, 5))
            Return StoreVal.Substring(5, LenDataVal)
        Catch ex As Exception
            Return "Error. Input Data could not be decrypted."
        End Try
    End Function

#End Region

#End Region
    ''' <summary>
    ''' gf_crypt starts from a random byte, so each attempt differs; up to 101 are made, and the
    ''' first whose decryption matches the input is returned, else the last. Hex writes values below
    ''' 16 as one digit while decryption reads pairs, so only attempts where every byte prints as
    ''' two digits round-trip.
    ''' </summary>
    Public Shared Function DoLegacyEncrypt(StringPassed As String) As String
        Dim EncryptedStr As String
        Dim DecryptedStr As String
        Dim dIndex As Integer
        Dim sPass As String
        If (StringPassed Is Nothing) Then StringPassed = ""
        sPass = StringPassed
        EncryptedStr = ""
        For dIndex = 0 To 100
            EncryptedStr = gf_crypt("E", "BRINOMEX", sPass)
            EncryptedStr = EncryptedStr.Replace(vbNullChar, "")
            DecryptedStr = gf_crypt("D", "BRINOMEX", EncryptedStr)
            DecryptedStr = DecryptedStr.Replace(vbNullChar, "")
            If (DecryptedStr = sPass) Then Exit For
        Next
        Return EncryptedStr
    End Function

    ''' <summary>
    ''' Decryption uses no random input, so DecryptedStr is the same on every pass; the loop only
    ''' repeats the re-encrypt check, and DecryptedStr is returned either way.
    ''' </summary>
    Public Shared Function DoLegacyDecrypt(StringPassed As String) As String
        Dim EncryptedStr As String
        Dim DecryptedStr As String
        Dim dIndex As Integer
        Dim sPass As String
        If (StringPassed Is Nothing) Then StringPassed = ""
        sPass = StringPassed
        EncryptedStr = ""
        DecryptedStr = ""
        For dIndex = 0 To 100
            DecryptedStr = gf_crypt("D", "BRINOMEX", sPass)
            DecryptedStr = DecryptedStr.Replace(vbNullChar, "")
            EncryptedStr = gf_crypt("E", "BRINOMEX", DecryptedStr)
            EncryptedStr = EncryptedStr.Replace(vbNullChar, "")
            If (DecryptedStr = gf_crypt("D", "BRINOMEX", EncryptedStr)) Then Exit For
        Next
        Return DecryptedStr
    End Function

    ''' <summary>
    ''' Action "E" encrypts; any other value decrypts.
    ''' </summary>
    Private Shared Function gf_crypt(Action As String, Key As String, Src As String, Optional doReverseCheck As Boolean = True)
        Dim Tmp As String = ""
        Dim KeyPos, KeyLen As Short
        Dim CurCharPos, Cur, LastCryptedChar, NewSrc As Short
        KeyPos = 0
        KeyLen = Key.Length
        If Action = "E" Then
            Randomize()
            LastCryptedChar = CShort((Rnd() * 10000 Mod 255) + 1)
            Tmp = Hex(LastCryptedChar)
            For CurCharPos = 1 To Len(Src)
                ' Each output byte adds the previous output byte to the character code modulo 255,
                ' then XORs a key character, e.g. 65 with previous 200 gives 10, and XOR 3 gives
                ' 9.
                Cur = (Asc(Mid(Src, CurCharPos, 1)) + LastCryptedChar) Mod 255
                ' KeyPos cycles 1 to KeyLen and back to 1, matching Mid's 1-based positions.
                If KeyPos < KeyLen Then
                    KeyPos = KeyPos + 1
                Else
                    KeyPos = 1
                End If
                Cur = Cur Xor (Asc(Mid(Key, KeyPos, 1)))
                Tmp = Tmp & Hex(Cur)
                LastCryptedChar = Cur
            Next
        Else
            ' The first two hex characters are the random start byte; each later pair is one
            ' output byte.
            LastCryptedChar = CShort(Val("&H" & Left(Src, 2)))
            For CurCharPos = 3 To Len(Src) Step 2
                Cur = CShort(Val("&H" & Trim(Mid(Src, CurCharPos, 2))))
                If KeyPos < KeyLen Then
                    KeyPos = KeyPos + 1
                Else
                    KeyPos = 1
                End If
                NewSrc = Cur Xor (Asc(Mid(Key, KeyPos, 1)))
                ' Undoes the modulo 255 addition: with 10 and previous 200, 255 + 10 - 200 gives
                ' 65; equal values give 255.
                If NewSrc <= LastCryptedChar Then
                    NewSrc = (255 + NewSrc - LastCryptedChar)
                Else
                    NewSrc = NewSrc - LastCryptedChar
                End If
                Tmp = Tmp & Chr(NewSrc)
                ' Chains on the ciphertext byte Cur, as encryption does.
                LastCryptedChar = Cur
            Next
        End If
        Return Tmp
    End Function
End Class
