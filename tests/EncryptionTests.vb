' Checks that each of the three ciphers restores the text it sealed, and how the safe-mode and
' token ciphers answer empty input or, for tokens, input that is not base64.
Imports Xunit

' Settings values and service tokens are stored encrypted; what one side writes the other must read back.
Public Class EncryptionTests

    <Fact>
    Public Sub SettingsValueSurvivesSafeModeRoundTrip()
        Dim plain = "Server=127.0.0.1;UID=sa"
        Dim sealed = BQWCFAPIClass.mdlEncryption.DoEncryptSafeMode(plain)
        ' Differing from the plain text shows the value was really changed before decryption
        ' restores it.
        Assert.NotEqual(plain, sealed)
        Assert.Equal(plain, BQWCFAPIClass.mdlEncryption.DoDecryptSafeMode(sealed))
        ' Empty text stays empty instead of being sealed.
        Assert.Equal("", BQWCFAPIClass.mdlEncryption.DoEncryptSafeMode(""))
    End Sub

    <Fact>
    Public Sub LegacyPasswordCipherRoundTrips()
        Dim sealed = BQWCFAPIClass.mdlEncryption.DoEncrypt("Secret#1")
        Assert.NotEqual("Secret#1", sealed)
        Assert.Equal("Secret#1", BQWCFAPIClass.mdlEncryption.DoDecrypt(sealed))
    End Sub

    <Fact>
    Public Sub ServiceTokenRoundTripsAndRejectsBadInput()
        Dim token = BQWCFAPIClass.clsBRINOMEXEncryption.EncryptData("42|Acme")
        Assert.Equal("42|Acme", BQWCFAPIClass.clsBRINOMEXEncryption.DecryptData(token))
        ' A password with braces is data, not a format.
        Assert.Equal("pa{ss}w0rd", BQWCFAPIClass.clsBRINOMEXEncryption.DecryptData(BQWCFAPIClass.clsBRINOMEXEncryption.EncryptData("pa{ss}w0rd")))
        ' Input that is not base64 is answered with an error string, not an exception.
        Assert.Equal("Error. Input Data is not base64 encoded.", BQWCFAPIClass.clsBRINOMEXEncryption.DecryptData("not base64!"))
        Assert.Equal("", BQWCFAPIClass.clsBRINOMEXEncryption.EncryptData(""))
    End Sub

End Class
