''' <summary>The settings files: XmlHelper over the CryptoAPI stand-in.</summary>
Public Class SettingsTests
    <Fact>
    Public Sub BackupConfigReadsBackOnlyWithItsKey()
        Dim env As New Env
        Dim file As String = Path.Combine(env.Root, "full.dat")
        ' The second mirror path holds a non-ASCII letter, so the round trip must keep characters
        ' beyond ASCII.
        Dim config As New BackupConfig With {.Folder = "/b/Schedule/Full", .MirrorFolder = "/m/Full", .MirrorFolder1 = "/n/März/Full"}
        config.Databases.Add("[one]")
        config.Databases.Add("[two]")
        Dim helper As New XmlHelper("EVVAZO")
        helper.Save(config, file)

        Dim loaded As BackupConfig = helper.Load(file)
        Assert.Equal("/b/Schedule/Full", loaded.Folder)
        Assert.Equal("/m/Full", loaded.MirrorFolder)
        Assert.Equal("/n/März/Full", loaded.MirrorFolder1)
        Assert.Equal(New String() {"[one]", "[two]"}, loaded.Databases.ToArray)

        ' Loading with another key does not throw; it yields a config with no folder and no
        ' databases.
        Dim other As BackupConfig = New XmlHelper("OTHERKEY").Load(file)
        Assert.True(String.IsNullOrEmpty(other.Folder))
        Assert.Empty(other.Databases)
    End Sub

    <Fact>
    Public Sub MailSettingsAreStoredEncrypted()
        Dim env As New Env
        Dim file As String = Path.Combine(env.Root, "data.dat")
        Dim config As New Configuration With {.SmtpHost = "mail.example.org", .SMTPPort = 2525, .ToEmailAddress = "to@example.org", .EmailLogin = "backup", .EnableSSL = True}
        Dim helper As New XmlHelper("EVVAZO")
        helper.SaveEncrypted(config, file)

        ' The bytes are read as ASCII, so any plain text left in the file can be found.
        Dim text As String = System.Text.Encoding.ASCII.GetString(IO.File.ReadAllBytes(file))
        Assert.DoesNotContain("mail.example.org", text)
        ' Neither the host nor the type's name shows in the bytes, so the file is not stored as
        ' plain XML.
        Assert.DoesNotContain("Configuration", text)
        Dim loaded As Configuration = helper.LoadEncrypted(file, False)
        Assert.Equal("mail.example.org", loaded.SmtpHost)
        Assert.Equal(2525, loaded.SMTPPort)
        Assert.Equal("to@example.org", loaded.ToEmailAddress)
        Assert.True(loaded.EnableSSL)
        ' With the wrong key the settings load empty, and the host is Nothing.
        Assert.Null(New XmlHelper("OTHERKEY").LoadEncrypted(file, False).SmtpHost)
    End Sub

    <Fact>
    Public Sub EncryptedStringDecryptsToTheOriginal()
        Dim encrypted As String = Protection.DataTransfer.EncryptString("mail.example.org", "EVVAZO")
        ' The encrypted string differs from the input and decrypts back to it with the same key.
        Assert.NotEqual("mail.example.org", encrypted)
        Assert.Equal("mail.example.org", Protection.DataTransfer.DecryptString(encrypted, "EVVAZO"))
    End Sub
End Class
