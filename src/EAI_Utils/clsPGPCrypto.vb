Imports System
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Diagnostics
Imports System.ComponentModel
Imports System.Security.Cryptography


Namespace EAI_Utils
Public Module clsPGPCrypto


    Public Function BuildPGPDecryptCommand(ByVal filePath As String, ByVal decryptedeFilePath As String, ByVal passPhrase As String) As String

        Dim sb As StringBuilder = New StringBuilder

        sb.Append(" --decrypt ")
        sb.Append(QuoteArgument(filePath))
        sb.Append("  --passphrase ")
        ' ExecuteCommand takes the passphrase off the command line and writes it to the program.
        sb.Append(QuoteArgument(passPhrase))
        sb.Append(" -o ")
        sb.Append(" ")
        sb.Append(QuoteArgument(decryptedeFilePath))
        sb.Append(" --overwrite remove ")

        Return sb.ToString

    End Function
    ''' <summary>
    ''' "No Passphrase" is a sentinel. Only that exact value gives -e with no --passphrase; any
    ''' other value, even empty, gives -es and passes it on.
    ''' </summary>
    Public Function BuildPGPEncryptCommand(ByVal filePath As String, ByVal encryptedeFilePath As String, ByVal strKey As String, ByVal flgDeleteFile As Boolean, Optional ByVal passPhrase As String = "No Passphrase") As String
        Dim sb As StringBuilder = New StringBuilder
        If (passPhrase = "No Passphrase") Then
            sb.Append(" -e ")
        Else
            sb.Append(" -es ")
        End If
        sb.Append(QuoteArgument(filePath))
        sb.Append(" -r ")
        sb.Append(QuoteArgument(strKey))
        If (passPhrase <> "No Passphrase") Then
            sb.Append(" --passphrase ")
            sb.Append(QuoteArgument(passPhrase))
        End If
        sb.Append(" -o ")
        sb.Append(" ")
        sb.Append(QuoteArgument(encryptedeFilePath))
        If (flgDeleteFile) Then
            sb.Append(" --input-cleanup wipe ")
        End If

        Return sb.ToString
    End Function

    ''' <summary>
    ''' Quotes for Windows command-line parsing: backslashes before a quote are doubled and the
    ''' quote escaped, so a"b becomes "a\"b". Trailing backslashes are doubled so the closing quote
    ''' survives, so C:\dir\ becomes "C:\dir\\". Nothing becomes "".
    ''' </summary>
    Private Function QuoteArgument(ByVal value As String) As String
        Dim escaped As String = Regex.Replace(If(value, ""), "(\\*)""", "$1$1\""")
        escaped = Regex.Replace(escaped, "(\\+)$", "$1$1")
        Return """" & escaped & """"
    End Function

    ''' <summary>
    ''' Does nothing when the options are empty. It waits at most ten seconds and reports neither
    ''' the exit code nor whether the process finished. A quoted --passphrase is replaced by
    ''' --passphrase-fd 0 and written to the program's standard input, so no process listing shows it.
    ''' </summary>
    Public Sub ExecuteCommand(ByVal ExeFilePath As String, ByVal commandOptions As String)

        Dim psi As ProcessStartInfo
        Dim passPhrase As Match = Regex.Match(If(commandOptions, ""), " --passphrase ""((?:[^""\\]|\\.)*)""")

        psi = New ProcessStartInfo(ExeFilePath, commandOptions)
        If passPhrase.Success Then
            psi.Arguments = commandOptions.Remove(passPhrase.Index, passPhrase.Length).Insert(passPhrase.Index, " --passphrase-fd 0")
            psi.UseShellExecute = False
            psi.RedirectStandardInput = True
        End If

        Try

            If Not String.IsNullOrEmpty(commandOptions) Then

                psi.CreateNoWindow = True

                Dim p As Process = Process.Start(psi)
                If passPhrase.Success Then
                    ' Undoes QuoteArgument: a run of backslashes before a quote or the end is halved.
                    p.StandardInput.WriteLine(Regex.Replace(passPhrase.Groups(1).Value, "(\\+)(""|$)", Function(m) New String("\"c, m.Groups(1).Length \ 2) & m.Groups(2).Value))
                    p.StandardInput.Close()
                End If
                p.WaitForExit(10000)
                p.Dispose()

            End If

        Catch wine As Win32Exception

            ' Only Win32Exception, for example a missing executable, is rewrapped. Other
            ' exceptions propagate unchanged.
            Throw (New Exception(wine.Message))

        End Try

    End Sub

End Module

End Namespace
