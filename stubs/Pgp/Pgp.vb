' Stand-in for the PGP command-line program, which cannot be had here. It takes the options that
' clsPGPCrypto builds and hands the work to GnuPG (gpg) in the GnuPG home that GNUPGHOME names:
'   -e FILE -r KEY -o OUT [--input-cleanup wipe]                    encrypt FILE for KEY
'   -es FILE -r KEY --passphrase P -o OUT [--input-cleanup wipe]    also sign with the secret key
'   --decrypt FILE --passphrase P -o OUT --overwrite remove         decrypt FILE, replacing OUT
' --passphrase-fd 0 in place of --passphrase P reads P from the first line of standard input, and
' the passphrase reaches gpg on its standard input. It exits with gpg's exit code; wipe removes FILE
' after success.
Module Pgp

    Function Main(ByVal args() As String) As Integer
        Dim options As New Dictionary(Of String, String)
        For i As Integer = 0 To args.Length - 2 Step 2
            options(args(i)) = args(i + 1)
        Next
        Dim gpg As New List(Of String) From {"--batch", "--yes", "--trust-model", "always", "-o", options("-o")}
        If options.ContainsKey("--passphrase-fd") Then options("--passphrase") = Console.In.ReadLine()
        If options.ContainsKey("--passphrase") Then gpg.AddRange({"--pinentry-mode", "loopback", "--passphrase-fd", "0"})
        Dim input As String
        If options.ContainsKey("--decrypt") Then
            input = options("--decrypt")
            gpg.Add("--decrypt")
        Else
            input = If(options.ContainsKey("-e"), options("-e"), options("-es"))
            gpg.AddRange({"-r", options("-r"), "--encrypt"})
            If options.ContainsKey("-es") Then gpg.Add("--sign")
        End If
        gpg.Add(input)
        Dim quoted = gpg.Select(Function(a) """" & a.Replace("\", "\\").Replace("""", "\""") & """")
        Dim run As Process = Process.Start(New ProcessStartInfo("gpg", String.Join(" ", quoted)) With {.UseShellExecute = False, .RedirectStandardInput = True})
        If options.ContainsKey("--passphrase") Then run.StandardInput.WriteLine(options("--passphrase"))
        run.StandardInput.Close()
        run.WaitForExit()
        If run.ExitCode = 0 AndAlso options.ContainsKey("--input-cleanup") Then IO.File.Delete(input)
        Return run.ExitCode
    End Function

End Module
