Imports System.IO
Imports EAI_Utils
Imports Xunit

' A GnuPG home of the tests' own, with one key whose secret part is locked by the passphrase "secret".
Public Class GnuPGFixture
    Implements IDisposable

    Public ReadOnly Home As String = Path.Combine(Path.GetTempPath(), "gpg" & Guid.NewGuid.ToString("N").Substring(0, 8))

    Public Sub New()
        Directory.CreateDirectory(Home)
        Environment.SetEnvironmentVariable("GNUPGHOME", Home)
        Gpg("--batch --pinentry-mode loopback --passphrase secret --quick-gen-key ""EAI Test <eai@example.com>"" future-default default never")
    End Sub

    Public Sub Gpg(ByVal arguments As String)
        Process.Start(New ProcessStartInfo("gpg", arguments) With {.UseShellExecute = False}).WaitForExit()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Process.Start("gpgconf", "--kill gpg-agent").WaitForExit()
    End Sub
End Class

Public Class PgpTests
    Implements IClassFixture(Of GnuPGFixture)

    Private ReadOnly _pgp As String = Path.GetFullPath("pgp.exe")
    Private ReadOnly _folder As String

    Public Sub New(ByVal gnupg As GnuPGFixture)
        _folder = gnupg.Home
    End Sub

    <Fact>
    Public Sub BuildsTheCommandLines()
        Assert.Equal(" -e ""C:\in\a.txt"" -r ""Key ID"" -o  ""C:\out\a.pgp""", clsPGPCrypto.BuildPGPEncryptCommand("C:\in\a.txt", "C:\out\a.pgp", "Key ID", False))
        Assert.Equal(" -es ""a"" -r ""k"" --passphrase ""p\""w"" -o  ""C:\out\\"" --input-cleanup wipe ", clsPGPCrypto.BuildPGPEncryptCommand("a", "C:\out\", "k", True, "p""w"))
        Assert.Equal(" -es ""a"" -r ""k"" --passphrase """" -o  ""b""", clsPGPCrypto.BuildPGPEncryptCommand("a", "b", "k", False, ""))
        Assert.Equal(" --decrypt ""a.pgp""  --passphrase ""x\\\""y"" -o  ""a.txt"" --overwrite remove ", clsPGPCrypto.BuildPGPDecryptCommand("a.pgp", "a.txt", "x\""y"))
    End Sub

    <Fact>
    Public Sub EncryptsAndDecryptsThroughThePgpCommandLine()
        Dim plain As String = Path.Combine(_folder, "plain one.txt")
        File.WriteAllText(plain, "assignment 1")
        clsPGPCrypto.ExecuteCommand(_pgp, clsPGPCrypto.BuildPGPEncryptCommand(plain, plain & ".pgp", "eai@example.com", False))
        Assert.True(File.Exists(plain))
        File.WriteAllText(Path.Combine(_folder, "out.txt"), "to be replaced")
        clsPGPCrypto.ExecuteCommand(_pgp, clsPGPCrypto.BuildPGPDecryptCommand(plain & ".pgp", Path.Combine(_folder, "out.txt"), "secret"))
        Assert.Equal("assignment 1", File.ReadAllText(Path.Combine(_folder, "out.txt")))
    End Sub

    <Fact>
    Public Sub SignsWithThePassphraseAndWipesTheInput()
        Dim plain As String = Path.Combine(_folder, "signed.txt")
        File.WriteAllText(plain, "assignment 2")
        clsPGPCrypto.ExecuteCommand(_pgp, clsPGPCrypto.BuildPGPEncryptCommand(plain, plain & ".pgp", "eai@example.com", True, "secret"))
        Assert.False(File.Exists(plain))
        clsPGPCrypto.ExecuteCommand(_pgp, clsPGPCrypto.BuildPGPDecryptCommand(plain & ".pgp", plain, "secret"))
        Assert.Equal("assignment 2", File.ReadAllText(plain))
        ' The passphrase reaches the program on its standard input, never in its arguments.
        Dim program As String = Path.Combine(_folder, "record.sh")
        File.WriteAllText(program, "#!/bin/sh" & vbLf & "echo ""$@"" > ""$0.args""; cat > ""$0.in""" & vbLf)
        Process.Start("chmod", "+x " & program).WaitForExit()
        clsPGPCrypto.ExecuteCommand(program, clsPGPCrypto.BuildPGPDecryptCommand("a.pgp", "a.txt", "se\cr""et\"))
        Assert.Equal("--decrypt a.pgp --passphrase-fd 0 -o a.txt --overwrite remove" & vbLf, File.ReadAllText(program & ".args"))
        Assert.Equal("se\cr""et\" & vbLf, File.ReadAllText(program & ".in"))
    End Sub

    <Fact>
    Public Sub StartsNothingWithoutOptionsAndRewrapsAMissingProgram()
        clsPGPCrypto.ExecuteCommand(Path.Combine(_folder, "missing.exe"), "")
        Dim ex As Exception = Assert.Throws(Of Exception)(Sub() clsPGPCrypto.ExecuteCommand(Path.Combine(_folder, "missing.exe"), "-e x"))
        Assert.NotEmpty(ex.Message)
    End Sub
End Class
