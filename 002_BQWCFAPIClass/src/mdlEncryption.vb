Option Explicit On
Imports System.Text
Imports System.Security.Cryptography
Imports System.IO

''' <summary>
''' Holds two unrelated schemes: gf_crypt, a seeded XOR cipher written as hex that DoEncrypt and
''' DoDecrypt wrap with round-trip checks, and a DES/Base64 pair whose safe-mode wrappers add and
''' strip a five-digit length prefix. Text from one scheme cannot be read by the other.
''' </summary>
Public Module mdlEncryption

    ' Function for Encrypt/Decrypt
    Public Function gf_crypt(ByVal Action As String, ByVal Key As String, ByVal Src As String, Optional ByVal doReverseCheck As Boolean = True)
        ' Action "E" encrypts and any other value decrypts. Encryption picks a random seed byte
        ' and writes it as hex. For each character it adds the previous output byte modulo 255,
        ' XORs the sum with the next key character (cycling through the key) and appends the
        ' result as hex. That output byte then chains into the next character. For example, with
        ' seed 16, character 'A' (65) and key code 3: (65+16) Mod 255 = 81, and 81 Xor 3 = 82,
        ' written "52".
        Dim lsDest As String = ""
        Dim lsKeyLen As Short
        Dim lsKeyIndex As Short
        Dim lsTemp As Short
        Dim lsSrcAsc As Short
        Dim lsTmpSrcAsc As Short
        Dim I As Short
        Dim lsSrctxt As String

        lsSrctxt = Src
        lsKeyLen = Key.Length

        If Action = "E" Then
            Randomize()
            ' Rnd() * 10000 Mod 255 lies between 0 and just under 255, and adding 1 keeps the seed
            ' above zero. Randomize reseeds from the timer, so the same text gets a different
            ' prefix and different ciphertext on each call.
            lsSrcAsc = (Rnd() * 10000 Mod 255) + 1
            ' Hex does not zero-pad, so a value below 16 is written as one digit. The decrypt
            ' branch reads fixed two-digit pairs, which is why DoEncrypt and DoDecrypt check that
            ' the result survives a round trip.
            lsDest = Hex(lsSrcAsc)
            For I = 1 To Len(Src)
                lsTmpSrcAsc = (Asc(Mid(Src, I, 1)) + lsSrcAsc) Mod 255
                ' lsKeyIndex starts at 0, so the first character uses key position 1, and after
                ' the last key position it wraps back to 1.
                If lsKeyIndex < lsKeyLen Then
                    lsKeyIndex = lsKeyIndex + 1
                Else
                    lsKeyIndex = 1
                End If
                lsTmpSrcAsc = lsTmpSrcAsc Xor Asc(Mid(Key, lsKeyIndex, 1))
                lsDest = lsDest & Hex(lsTmpSrcAsc)
                ' Chaining on the output byte rather than the plain one makes each byte depend on
                ' all earlier ones; decryption mirrors this by carrying the byte it just read.
                lsSrcAsc = lsTmpSrcAsc
            Next
        Else
            ' The first two characters hold the seed. Pairs from position 3 on are the encrypted
            ' bytes, and Trim lets a trailing single digit parse on its own.
            lsSrcAsc = Val("&H" & Left(Src, 2))
            For I = 3 To Len(Src) Step 2
                lsTmpSrcAsc = Val("&H" & Trim(Mid(Src, I, 2)))
                If lsKeyIndex < lsKeyLen Then
                    lsKeyIndex = lsKeyIndex + 1
                Else
                    lsKeyIndex = 1
                End If
                lsTemp = lsTmpSrcAsc Xor Asc(Mid(Key, lsKeyIndex, 1))
                ' This undoes the Mod 255 addition: if the XORed value is not above the previous
                ' byte, the sum had wrapped, so 255 is added back. With previous byte 200 and
                ' value 10, 255 + 10 - 200 = 65, since (65 + 200) Mod 255 was 10.
                If lsTemp <= lsSrcAsc Then
                    lsTemp = 255 + lsTemp - lsSrcAsc
                Else
                    lsTemp = lsTemp - lsSrcAsc
                End If
                lsDest = lsDest & Chr(lsTemp)
                lsSrcAsc = lsTmpSrcAsc
            Next
        End If

        Return lsDest

    End Function

    ''' <summary>
    ''' Decrypts with the fixed key, then re-encrypts and decrypts again to confirm the text
    ''' survives a round trip, for up to 101 passes. Decryption is deterministic, so tString1 is the
    ''' same on every pass and is returned whether or not a check succeeded. Nothing is treated as
    ''' an empty string.
    ''' </summary>
    Public Function DoDecrypt(StringPassed As String) As String
        If StringPassed Is Nothing Then StringPassed = ""
        Dim tString As String = ""
        Dim tString1 As String = ""
        Dim i As Integer = 0
        Do While (1)
            tString1 = gf_crypt("D", "BRINOMEX", StringPassed)
            tString1 = tString1.Replace(vbNullChar, "")
            tString = gf_crypt("E", "BRINOMEX", tString1)
            tString = tString.Replace(vbNullChar, "")
            If (tString1 = gf_crypt("D", "BRINOMEX", tString)) Then
                DoDecrypt = tString1
                Exit Do
            End If
            i = i + 1
            If i > 100 Then Exit Do
        Loop
        Return tString1
    End Function

    ''' <summary>
    ''' Because encryption is random, the loop retries until decrypting the output (with null
    ''' characters stripped) gives back the input, for at most 101 attempts. After that the last
    ''' attempt is returned unchecked. Nothing is treated as an empty string.
    ''' </summary>
    Public Function DoEncrypt(StringPassed As String) As String
        If StringPassed Is Nothing Then StringPassed = ""
        Dim tString As String = ""
        Dim tString1 As String = ""
        Dim i As Integer = 0
        Do While (1)
            tString = gf_crypt("E", "BRINOMEX", StringPassed)
            tString = tString.Replace(vbNullChar, "")
            tString1 = gf_crypt("D", "BRINOMEX", tString)
            tString1 = tString1.Replace(vbNullChar, "")
            If (tString1 = StringPassed) Then
                DoEncrypt = tString
                Exit Do
            End If
            i = i + 1
            If i > 100 Then Exit Do
        Loop
        Return tString
    End Function

#Region "Safe Mode Encyrption Decryption"

    ''' <summary>
    ''' Null or empty input returns an empty string. Otherwise the text is prefixed with its length
    ''' as five zero-padded digits, so "abc" becomes "00003abc". This lets the decrypt side cut the
    ''' result back to exactly the original characters.
    ''' </summary>
    Public Function DoEncryptSafeMode(ByVal strData As String) As String

        If Not String.IsNullOrEmpty(strData) Then
            'Check length of data for encryption.
            If strData.Length > 92160 Then
                ' 92160 is 90 x 1024, and the limit is checked before prefixing, so the length
                ' always fits the five-digit field. Callers get this message text in place of
                ' ciphertext and must tell the two apart.
                Return "Error. Data String too large. Keep within 90Kb."
            End If
            'convert to string of five positions
            Dim dataLen As String = String.Format("{0,5:00000}", strData.Length)
            strData = dataLen + Convert.ToString(strData)

            Return EncryptWithoutDataLength(strData)

        End If
        Return ""
    End Function
    ''' <summary>
    ''' Blank or whitespace-only input returns an empty string. Other text is encoded as UTF-8 and
    ''' run through DES with 8-byte ASCII key and IV and the provider's default CBC mode and PKCS7
    ''' padding. The ciphertext is returned as Base64.
    ''' </summary>
    Public Function EncryptWithoutDataLength(ByVal strData As String) As String
        Dim encryptedstr As String = String.Empty
        If Not String.IsNullOrWhiteSpace(strData) Then
            'Check length of data for encryption.
            If strData.Length > 92160 Then
                Return "Error. Data String too large. Keep within 90Kb."
            End If

            Dim encryptdata() As Byte
            Dim plainbytes() As Byte
            Dim objmemstream As MemoryStream
            Dim cryptostream As CryptoStream
            Dim objdescrypt As DESCryptoServiceProvider
            Dim objcrptTrans As ICryptoTransform
            Dim bytePos As Integer = 0
            Dim secretkey() As Byte
            Dim initVector() As Byte

            plainbytes = System.Text.Encoding.UTF8.GetBytes(strData)

            objdescrypt = New DESCryptoServiceProvider

            secretkey = System.Text.Encoding.ASCII.GetBytes("CHANGEME")
            initVector = System.Text.Encoding.ASCII.GetBytes("CHANGEME")

            objcrptTrans = objdescrypt.CreateEncryptor(secretkey, initVector)
            Dim objmemstream1 As MemoryStream = New MemoryStream(plainbytes)
            ' The CryptoStream reads from the plaintext stream and encrypts as it goes. Each 1 KB
            ' Read is appended to objmemstream until Read returns 0, and reaching the end also
            ' emits the final padded block.
            cryptostream = New CryptoStream(objmemstream1, objcrptTrans, CryptoStreamMode.Read)
            objmemstream = New MemoryStream
            bytePos = 0
            Dim bytebuffer(1023) As Byte
            Do
                bytePos = cryptostream.Read(bytebuffer, 0, 1024)
                If bytePos Then objmemstream.Write(bytebuffer, 0, bytePos)
            Loop While (bytePos > 0)

            If objmemstream.Length <> 0 Then
                ' GetBuffer can return more bytes than were written, so only the first Length
                ' bytes are encoded.
                encryptedstr = Convert.ToBase64String(objmemstream.GetBuffer(), 0, Convert.ToInt32(objmemstream.Length))
            End If
        End If
        Return encryptedstr
    End Function


    ''' <summary>
    ''' This does the same as DoDecryptSafeMode but without the empty check. The input must come
    ''' from DoEncryptSafeMode, because the first five decrypted characters are read as the length
    ''' and exactly that many following characters are returned.
    ''' </summary>
    Public Function Decrypt(ByVal strData As String) As String

        Dim strDecrypted As String = DecryptWithoutDataLength(strData)

        Dim dataLength As Integer = Convert.ToInt32(strDecrypted.Substring(0, 5))

        strDecrypted = strDecrypted.Substring(5, dataLength)
        Return strDecrypted
    End Function

    ''' <summary>
    ''' Null or empty input returns an empty string. Otherwise the five-digit prefix added by
    ''' DoEncryptSafeMode is parsed and exactly that many characters after it are kept, so
    ''' "00003abc" gives "abc".
    ''' </summary>
    Public Function DoDecryptSafeMode(ByVal strData As String) As String

        If Not String.IsNullOrEmpty(strData) Then

            Dim strDecrypted As String = DecryptWithoutDataLength(strData)
            Dim dataLength As Integer = Convert.ToInt32(strDecrypted.Substring(0, 5))

            strDecrypted = strDecrypted.Substring(5, dataLength)

            Return strDecrypted

        End If

        Return ""

    End Function
    ''' <summary>
    ''' Reverses EncryptWithoutDataLength: the Base64 text is decoded to bytes and written through a
    ''' DES decryptor with the same key, IV and defaults into objmemstream. The output is then read
    ''' back as UTF-8. Whitespace-only input gives an empty string.
    ''' </summary>
    Public Function DecryptWithoutDataLength(ByVal strData As String) As String
        Dim decryptedstr As String = String.Empty
        If Not String.IsNullOrWhiteSpace(strData) Then

            Dim plainbytes() As Byte
            Dim objmemstream As MemoryStream = New MemoryStream()
            Dim cryptostream As CryptoStream
            Dim objdescrypt As DESCryptoServiceProvider = New DESCryptoServiceProvider

            Dim objcrptTrans As ICryptoTransform
            Dim secretkey() As Byte
            Dim initVector() As Byte

            secretkey = System.Text.Encoding.ASCII.GetBytes("CHANGEME")
            initVector = System.Text.Encoding.ASCII.GetBytes("CHANGEME")

            objcrptTrans = objdescrypt.CreateDecryptor(secretkey, initVector)

            cryptostream = New CryptoStream(objmemstream, objcrptTrans, CryptoStreamMode.Write)
            ReDim plainbytes(strData.Length - 1)

            ' This replaces the array just sized by ReDim; the Base64 decode sets the real length.
            plainbytes = Convert.FromBase64CharArray(strData.ToCharArray, 0, strData.Length)


            Dim intStartpos As Long = 0
            Dim intTotelRecord As Long = strData.Length
            ' Each pass writes from intStartpos to the end of the bytes, then moves intStartpos to
            ' the decrypted output's length. The loop stops once the output is at least as long as
            ' the ciphertext.
            While plainbytes.Length > intStartpos

                cryptostream.Write(plainbytes, intStartpos, plainbytes.Length - intStartpos)
                intStartpos = objmemstream.Length
            End While
            ' Only the first Length bytes of the buffer are decoded, because GetBuffer may hold
            ' spare capacity.
            decryptedstr = System.Text.Encoding.UTF8.GetString(objmemstream.GetBuffer(), 0, objmemstream.Length)
        End If
        Return decryptedstr
    End Function

    Public Function ValidateEncryptAlgo() As Boolean

        ' This is a round-trip self-test. A fixed text mixing letters, digits, spaces, quotes and
        ' punctuation is encrypted and decrypted in safe mode, and True is returned only on an
        ' exact match.
        Dim strData As String = "THis IS Such A Funny Text With Lots of $'s and #'s INVOLVED. e ,.;'[]-0987654321`';'[]098765431qwereriorrororororod  jdsjdjdjd jdjdjdjdjdjdjjdjdjdjdddddd sjkfjs THis IS Such A Funny Text With Lots of $'s and #'s INVOLVED. e ,.;'[]-0987654321`';'[]098765431qwereriorrororororod  jdsjdjdjd jdjdjdjdjdjdjjdjdjdjdddddd sjkfjs %!@#$%^&*()<>?:'''\"""
        Dim encrypted As String = DoEncryptSafeMode(strData)
        Dim decrypted As String = DoDecryptSafeMode(encrypted)

        If decrypted.Equals(strData) Then
            Return True
        End If

        Return False

    End Function

#End Region

End Module
