' Copies every file matching an input path pattern into an output directory, optionally inserting
' a timestamp before the extension, and never overwrites an existing file. Main drives a fixed
' order: GetCmdLineArgs fills the three module fields from ParseCommandLine results and an
' optional command file, ValidateParameters checks and normalizes them, and CopyTheFile performs
' the copies. Because each step reads what the previous one wrote, the calls must stay in this
' order. Any exception reaches Main, which prints its message and sets exit code 1.
Imports System.IO
Namespace CopyFiles

Module CopyFiles

    ''' <summary>
    ''' Shared state: written by GetCmdLineArgs, normalized in place by ValidateParameters, then
    ''' passed by Main to CopyTheFile.
    ''' </summary>
    Private m_sInputPath As String = ""
    Private m_sOutputDir As String = ""
    Private m_bTimeStamp As Boolean = False

    <STAThread()> _
    Public Sub Main()
        ' Help is shown only when the whole trimmed command line is exactly ?, -? or /?, so a help
        ' flag mixed with other arguments is parsed as ordinary arguments.
        If Trim(UCase(Command())) = "?" OrElse Trim(UCase(Command())) = "-?" OrElse Trim(UCase(Command())) = "/?" Then
            Usage()
            Exit Sub
        End If

        Try
            'Get command line args
            GetCmdLineArgs()
            'Validate parameters
            Debug.WriteLine(m_sInputPath)
            Debug.WriteLine(m_sOutputDir)
            ValidateParameters()
            'Do file operations
            CopyTheFile(m_sInputPath, m_sOutputDir, m_bTimeStamp)
        Catch ex As Exception
            ' Console.Write adds no newline after the message.
            Console.Write("Error ! {0}", ex.Message)
            Environment.ExitCode = 1
        End Try

    End Sub

    Public Sub GetCmdLineArgs()
        Dim Args() As CmdLineArgs
        Dim CmdFile As String
        Dim i As Int32
        Dim CmdFileArgs() As CmdLineArgs
        Dim cArgName As String
        Dim cArgVal As String

        Dim sCmdLine As String = Command()
        ' With an empty command line the fields keep their defaults and validation decides the
        ' outcome.
        If sCmdLine = "" Then
            Exit Sub
        End If

        Args = ParseCommandLine(sCmdLine)
        ' Index 0 of the parsed array is never filled, so the loop starts at 1. Positional and
        ' named forms set the same field and the last one wins, so "a.txt INPUTPATH=b.txt" copies
        ' b.txt.
        For i = 1 To UBound(Args, 1)

            ' For each argument specified, record it.
            Debug.WriteLine(Args(i).Param & "=" & Args(i).Value)
            cArgName = UCase(Args(i).Param)
            If (cArgName = "P1") OrElse (cArgName = "INPUTPATH") Then
                m_sInputPath = Args(i).Value
            ElseIf (cArgName = "P2") OrElse (cArgName = "OUTPUTDIR") Then
                m_sOutputDir = Args(i).Value
            ElseIf (cArgName = "P3") OrElse (cArgName = "TIMESTAMP") Then
                cArgVal = UCase(Args(i).Value)
                ' Any value other than TRUE in any letter case, including an empty value, turns
                ' the timestamp off.
                If (cArgVal = "TRUE") Then
                    m_bTimeStamp = True
                Else
                    m_bTimeStamp = False
                End If
            ElseIf (cArgName = "CMDFILE") Then
                ' The file named here is read only after every command-line argument has been
                ' handled, so its settings override those on the command line.
                CmdFile = Args(i).Value
            End If

        Next i

        If CmdFile > "" Then
            Try
                'Parse the command file
                CmdFileArgs = ParseCommandFile(CmdFile)
            Catch Ex As Exception
                Throw New Exception(Ex.Message)
            End Try

            ' A CMDFILE entry inside the command file has no branch below and is ignored, so
            ' command files do not nest.
            For i = 1 To UBound(CmdFileArgs, 1)

                ' For each argument specified, record it.
                Debug.WriteLine(CmdFileArgs(i).Param & "=" & CmdFileArgs(i).Value)
                cArgName = UCase(CmdFileArgs(i).Param)
                If (cArgName = "P1") OrElse (cArgName = "INPUTPATH") Then
                    m_sInputPath = CmdFileArgs(i).Value
                ElseIf (cArgName = "P2") OrElse (cArgName = "OUTPUTDIR") Then
                    m_sOutputDir = CmdFileArgs(i).Value
                ElseIf (cArgName = "P3") OrElse (cArgName = "TIMESTAMP") Then
                    cArgVal = UCase(CmdFileArgs(i).Value)
                    If (cArgVal = "TRUE") Then
                        m_bTimeStamp = True
                    Else
                        m_bTimeStamp = False
                    End If
                End If

            Next i

        End If

    End Sub

    Public Sub ValidateParameters()
        Dim bParmsOK As Boolean = False

        ' Check the input file
        If Dir(m_sInputPath) = "" Then
            Throw New Exception("File not found at " & m_sInputPath)
        End If

        ' Removes at most one quote from each end and then trims, so a value of "C:\out " becomes
        ' C:\out.
        If m_sOutputDir.StartsWith("""") Then
            m_sOutputDir = m_sOutputDir.Remove(0, 1)   ' Get leading quote off of output directory, if any
        End If
        If m_sOutputDir.EndsWith("""") Then
            m_sOutputDir = m_sOutputDir.Remove(Len(m_sOutputDir) - 1, 1)   ' Get trailing quote off of output directory, if any
        End If
        m_sOutputDir = Trim(m_sOutputDir)

        ' Default output directory to current directory
        If m_sOutputDir = "" Then
            m_sOutputDir = ".\"
        End If

        ' Check to see if the directory exists
        Dim diTest As New System.IO.DirectoryInfo(m_sOutputDir)
        ' FullName turns a relative path into an absolute one, and the trailing backslash lets
        ' CopyTheFile join the directory and file names by simple concatenation.
        If diTest.Exists Then
            ' If so, make sure it ends with a directory delimiter
            m_sOutputDir = diTest.FullName
            If Not (m_sOutputDir.EndsWith("\")) Then
                m_sOutputDir &= "\"
            End If
        Else
            ' If not, tell the user
            Throw New Exception("Invalid directory " & m_sOutputDir)
        End If

    End Sub

    Public Sub CopyTheFile(ByVal InputPath As String, ByVal OutputDir As String, ByVal TimeStamp As Boolean)
        Dim bSuccess As Boolean
        Dim diSource As System.IO.DirectoryInfo
        Dim fiSource As System.IO.FileInfo
        Dim i As Integer
        Dim iSuffixStart As Integer = 0
        Dim iDirDelimPos As Integer = 0
        Dim sSuffix As String
        Dim sSourceDirName As String
        Dim sFileName As String

        ' If no directory delimeter, add one
        If Not (OutputDir.EndsWith("\")) Then
            OutputDir &= "\"
        End If

        ' Determine position of last directory delimiter
        i = InStr(InputPath, "\")
        Do While i > 0
            iDirDelimPos = i
            i = InStr(i + 1, InputPath, "\")
        Loop

        ' Set the source directory path
        If iDirDelimPos = 0 Then
            sSourceDirName = ".\"
        Else
            sSourceDirName = Mid(InputPath, 1, iDirDelimPos)
        End If

        ' Normalize the source directory path
        diSource = New System.IO.DirectoryInfo(sSourceDirName)
        ' sFileName is appended directly to this path below.
        sSourceDirName = diSource.FullName

        ' Copy each file matching the input path
        sFileName = Dir(InputPath)
        Do While sFileName > ""

            Dim sTarget As String
            sTarget = OutputDir & sFileName
            sSuffix = ""
            bSuccess = False

            ' Insert the timestamp before the filename extension,
            ' found by searching for the last period
            If TimeStamp = True Then
                Dim sDateText As String
                ' Now is read again for each file, so files copied across a minute boundary get
                ' different stamps.
                sDateText = "." & Format(Now, "yyMMdd_HHmm")
                iSuffixStart = 0
                ' Finds the last period in the file name, after the output directory. If there is
                ' none, the stamp is appended to the end.
                i = InStr(Len(OutputDir) + 1, sTarget, ".")
                Do While i > 0
                    iSuffixStart = i
                    i = InStr(i + 1, sTarget, ".")
                Loop
                If iSuffixStart = 0 Then
                    sTarget = sTarget & sDateText
                Else
                    sTarget = Mid(sTarget, 1, iSuffixStart - 1) & sDateText & Mid(sTarget, iSuffixStart)
                End If
            End If

            ' Determine whether file already exists
            If Not (System.IO.File.Exists(sTarget)) Then

                ' It doesn't exist, so okay to copy
                System.IO.File.Copy(sSourceDirName & sFileName, sTarget)
                bSuccess = True

            Else

                ' Loop suffixes .000 through .999 looking for an 
                ' unused filename
                For i = 0 To 999
                    If (i < 10) Then
                        sSuffix = ".00" & Trim(Str(i))
                    ElseIf (i < 100) Then
                        sSuffix = ".0" & Trim(Str(i))
                    Else
                        sSuffix = "." & Trim(Str(i))
                    End If

                    ' Is this target filename already in use?
                    If Not (System.IO.File.Exists(sTarget & sSuffix)) Then
                        ' No, it's available.
                        System.IO.File.Copy(sSourceDirName & sFileName, sTarget & sSuffix)
                        bSuccess = True
                        Exit For
                    End If
                Next i

            End If

            ' sSuffix is still empty for a direct copy, so the message shows the plain target. If
            ' all 1000 suffixes are taken, the exception stops the copy of any remaining matches.
            If (bSuccess = True) Then
                Console.WriteLine("Copied {0} to {1}", sSourceDirName & sFileName, sTarget & sSuffix)
            Else
                Throw New Exception("Could not copy file " & InputPath & " to " & sTarget)
            End If

            ' Continues the enumeration started by Dir(InputPath) above.
            sFileName = Dir()

        Loop

    End Sub

    ''' <summary>
    ''' Prints the help text shown when Main receives a help flag.
    ''' </summary>
    Public Sub Usage()
        Console.WriteLine("Copies one or more files and optionally inserts a timestamp in the filename(s).")
        Console.WriteLine()
        Console.WriteLine("Usage:")
        Console.WriteLine("COPYFILES [INPUTPATH=]filepath [OUTPUTDIR=]dirname]")
        Console.WriteLine("   [TIMESTAMP=TRUE|FALSE]")
        Console.WriteLine("COPYFILES [CMDFILE=textfile]")
        Console.WriteLine()
        Console.WriteLine("  [INPUTPATH]=filepath    Path of the file(s) to copy.  The parameter name")
        Console.WriteLine("                          INPUTPATH need only be specified if a command")
        Console.WriteLine("                          file is used.")
        Console.WriteLine("  [OUTPUTDIR=]dirname]    Output directory.  If not specified, the current")
        Console.WriteLine("                          directory is assumed (file will be renamed).")
        Console.WriteLine("                          The parameter name OUTPUTDIR need only be")
        Console.WriteLine("                          specified if a command file is used.")
        Console.WriteLine("  [TIMESTAMP=TRUE|FALSE]  Insert a timestamp before the file extention.")
        Console.WriteLine("                          Default is FALSE.  The parameter name TIMESTAMP")
        Console.WriteLine("                          need only be specified if a command file is used.")
        Console.WriteLine("  [CMDFILE=textfile]      Path to a text file containing command-line")
        Console.WriteLine("                          arguments.")
    End Sub 'Usage


End Module

End Namespace
