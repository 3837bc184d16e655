Imports System.IO
Imports System.Text.RegularExpressions
Imports Xunit

Namespace CopyFiles.Tests

    ''' <summary>
    ''' Runs COPYFILES.exe under Mono as a user does, in a folder of its own.
    ''' </summary>
    Public Class CopyFilesTests

        ''' <summary>
        ''' These tests run COPYFILES.exe under mono as a separate process, each in a fresh temp
        ''' folder named with a GUID. xUnit builds a new instance for every test, so the constructor
        ''' seeds each test's folder with an in and an out folder. Run starts the program there and
        ''' returns its standard output and exit code, and OutFiles reports what landed in out. The
        ''' last two tests call ParseCommandLine and ParseValuesOnly directly instead of through the
        ''' executable.
        ''' </summary>
        Private ReadOnly m_sWorkDir As String = Path.Combine(Path.GetTempPath(), "copyfiles-vb-" & Guid.NewGuid().ToString("N"))

        ''' <summary>
        ''' The .log file lets the tests tell a *.txt pattern apart from *.log.
        ''' </summary>
        Public Sub New()
            Directory.CreateDirectory(Path.Combine(m_sWorkDir, "in"))
            Directory.CreateDirectory(Path.Combine(m_sWorkDir, "out"))
            File.WriteAllText(Path.Combine(m_sWorkDir, "in", "a.txt"), "alpha")
            File.WriteAllText(Path.Combine(m_sWorkDir, "in", "b.txt"), "beta")
            File.WriteAllText(Path.Combine(m_sWorkDir, "in", "c.log"), "gamma")
        End Sub

        Private Function Run(ByVal sArguments As String, ByRef iExitCode As Integer) As String
            ' The executable's path is quoted so that spaces in the test's base directory survive
            ' as one argument.
            Dim psi As New ProcessStartInfo("mono", """" & Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "COPYFILES.exe") & """ " & sArguments)
            psi.WorkingDirectory = m_sWorkDir
            psi.UseShellExecute = False
            psi.RedirectStandardOutput = True
            ' MONO_IOMAP=all lets mono resolve backslash paths such as in\*.txt on Unix file
            ' systems.
            psi.EnvironmentVariables("MONO_IOMAP") = "all"
            Using p As Process = Process.Start(psi)
                ' Output is read to the end before WaitForExit, because waiting first can hang
                ' once the redirected pipe fills.
                Dim sOutput As String = p.StandardOutput.ReadToEnd()
                p.WaitForExit()
                iExitCode = p.ExitCode
                Return sOutput
            End Using
        End Function

        Private Function OutFiles() As String()
            ' Names are sorted so array comparisons do not depend on the order the file system
            ' returns them in.
            Return Directory.GetFiles(Path.Combine(m_sWorkDir, "out")).Select(Function(f) Path.GetFileName(f)).OrderBy(Function(f) f).ToArray()
        End Function

        <Fact>
        Public Sub CopiesMatchingFilesAndSuffixesTakenNames()
            Dim iExitCode As Integer
            Dim sOutput As String = Run("""in\*.txt"" out", iExitCode)
            Assert.Equal(0, iExitCode)
            ' Multiline makes ^ and $ match per line, so the count is one "Copied" line each for
            ' a.txt and b.txt.
            Assert.Equal(2, Regex.Matches(sOutput, "^Copied .* to .*$", RegexOptions.Multiline).Count)
            Assert.Equal({"a.txt", "b.txt"}, OutFiles())

            ' Copying the same files again must not overwrite them; each taken name gets a .000
            ' suffix holding the new copy.
            Run("""in\*.txt"" out", iExitCode)
            Assert.Equal({"a.txt", "a.txt.000", "b.txt", "b.txt.000"}, OutFiles())
            Assert.Equal("alpha", File.ReadAllText(Path.Combine(m_sWorkDir, "out", "a.txt.000")))
        End Sub

        <Fact>
        Public Sub TimeStampGoesBeforeTheExtension()
            Dim iExitCode As Integer
            Run("""in\a.txt"" out TIMESTAMP=TRUE", iExitCode)
            Dim sName As String = Assert.Single(OutFiles())
            ' The stamp is six digits, an underscore and four digits, placed between the name and
            ' .txt.
            Assert.Matches("^a\.\d{6}_\d{4}\.txt$", sName)

            ' A name without extension gets the stamp at its end, not in a folder with a period.
            File.WriteAllText(Path.Combine(m_sWorkDir, "in", "noext"), "n")
            Directory.CreateDirectory(Path.Combine(m_sWorkDir, "out.d"))
            Run("""in\noext"" out.d TIMESTAMP=TRUE", iExitCode)
            Assert.Equal(0, iExitCode)
            Assert.Matches("^noext\.\d{6}_\d{4}$", Path.GetFileName(Assert.Single(Directory.GetFiles(Path.Combine(m_sWorkDir, "out.d")))))
        End Sub

        <Fact>
        Public Sub CommandFileSettingsOverrideTheCommandLine()
            ' Lines starting with #, ; or ' are skipped, so the INPUTPATH inside the first line is
            ' ignored; spaces around = are allowed.
            File.WriteAllLines(Path.Combine(m_sWorkDir, "cmd.txt"), {
                "# comment INPUTPATH=in\b.txt",
                "; comment",
                "' comment",
                "INPUTPATH=in\*.log",
                "OUTPUTDIR = out"})
            Dim iExitCode As Integer
            ' The command file's values win, so in\*.log is copied to out rather than in\a.txt to
            ' nowhere.
            Dim sOutput As String = Run("CMDFILE=cmd.txt INPUTPATH=""in\a.txt"" OUTPUTDIR=nowhere", iExitCode)
            Assert.Equal(0, iExitCode)
            Assert.Equal({"c.log"}, OutFiles())
        End Sub

        <Fact>
        Public Sub HelpAndErrors()
            Dim iExitCode As Integer
            For Each sHelp As String In {"?", "-?", "/?"}
                Assert.StartsWith("Copies one or more files", Run(sHelp, iExitCode))
                Assert.Equal(0, iExitCode)
            Next

            ' The whole output must match exactly, with no trailing newline or usage text.
            Assert.Equal("Error ! File not found at in\none.txt", Run("""in\none.txt"" out", iExitCode))
            Assert.Equal(1, iExitCode)

            Assert.StartsWith("Error ! Invalid directory", Run("""in\a.txt"" missing", iExitCode))
            Assert.Equal(1, iExitCode)
        End Sub

        Private Shared Function Pairs(ByVal sCommandLine As String) As String()
            ' Skip(1) drops the first returned element, and each remaining argument becomes
            ' "Param|Value".
            Return ParseCommandLine(sCommandLine).Skip(1).Select(Function(a) a.Param & "|" & a.Value).ToArray()
        End Function

        <Fact>
        Public Sub ParseCommandLineNamesPositionalValues()
            ' Only positional values are numbered, so c is P3 even though x=1 sits between b and
            ' c.
            Assert.Equal({"P1|a", "P2|b", "x|1", "P3|c"}, Pairs("a b x=1 c"))
            Assert.Equal({"name|""a value""", "n|5"}, Pairs("name = ""a value"" n=  5"))
            Assert.Equal({"P1|in", "last|"}, Pairs("in last="))
            ' Only a|1 comes back: neither the nameless =2 nor the later b=3 appears.
            Assert.Equal({"a|1"}, Pairs("a=1 =2 b=3"))
            Assert.Empty(Pairs("   "))
            ' A leading dash gives a name with an empty value and takes no P number, and repeated
            ' spaces count as one.
            Assert.Equal({"P1|a", "flag|", "P2|b", "x|1", "last|"}, Pairs("a   -flag b x=1 -last"))
        End Sub

        <Fact>
        Public Sub ParseValuesOnlyKeepsQuotedValuesWhole()
            Assert.Equal({"a", """b c""", "d"}, ParseValuesOnly("a ""b c"" d").Skip(1).ToArray())
            ' An unmatched quote is not joined, so the value splits at the space and keeps its
            ' lone quote.
            Assert.Equal({"""b", "c"}, ParseValuesOnly("""b c").Skip(1).ToArray())
        End Sub

    End Class

End Namespace
