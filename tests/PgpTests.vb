Imports EAI_Utils
Imports Xunit

Public Class PgpTests

    <Fact>
    Public Sub BuildsTheCommandLines()
        Assert.Equal(" -e ""C:\in\a.txt"" -r ""Key ID"" -o  ""C:\out\a.pgp""", clsPGPCrypto.BuildPGPEncryptCommand("C:\in\a.txt", "C:\out\a.pgp", "Key ID", False))
        Assert.Equal(" -es ""a"" -r ""k"" --passphrase ""p\""w"" -o  ""C:\out\\"" --input-cleanup wipe ", clsPGPCrypto.BuildPGPEncryptCommand("a", "C:\out\", "k", True, "p""w"))
        Assert.Equal(" -es ""a"" -r ""k"" --passphrase """" -o  ""b""", clsPGPCrypto.BuildPGPEncryptCommand("a", "b", "k", False, ""))
        Assert.Equal(" --decrypt ""a.pgp""  --passphrase ""x\\\""y"" -o  ""a.txt"" --overwrite remove ", clsPGPCrypto.BuildPGPDecryptCommand("a.pgp", "a.txt", "x\""y"))
    End Sub
End Class
