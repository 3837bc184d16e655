Option Strict On
Option Explicit On
Imports System.IO

Namespace CopyFiles

''' <summary>
''' One parsed option. Named options keep their name as typed. Positional values are given the names
''' "P1", "P2", ... by ParseCommandLine.
''' </summary>
Public Structure CmdLineArgs
    Public Param As String
    Public Value As String
End Structure

Module CmdLine

    '======================================================================
    ' NAME:         ParseCommandLine
    ' PARAMETERS:   CommandLine - The command line passed to the program. 
    '
    '               Expected format is parameterlist where
    '               parameterlist is:
    '                   param=value [ParamList]
    '
    '               param is the command option name
    '               value is the option value
    '
    '               Options with no value may be specified either as
    '                   -paramname
    '               or
    '                   /paramname
    '               in which case, value is an empty string.  
    '
    '               Value may be a quoted string in which case white space 
    '               is allowed:
    '                   "value with whitespace"
    '               though quotes are optional for unquoted strings.
    '
    '               Whitespace between param, equals sign, and quoted value
    '               is allowed.  For example, both of the following are valid:
    '                   param = "value"
    '                   param="value"
    '
    ' RETURNS:      Array of CmdLineArgs containing Parameter/Value pairs.
    '
    ' DESCRIPTION:  Parses command line parameters
    '======================================================================
    Function ParseCommandLine(ByVal CommandLine As String) As CmdLineArgs()
        Dim ArgCount As Int32
        ' Slot 0 is never filled; results start at index 1, so callers loop from 1 to UBound. An
        ' empty or all-space command line returns just this slot (UBound 0).
        Dim Args(0) As CmdLineArgs
        Dim PPos As Int32
        Dim TmpString As String
        Dim CmdLine As String
        Dim EqualPos As Int32
        Dim ValueEndPos As Int32
        Dim ParamStartPos As Int32
        Dim i As Int32
        Dim NoParamCount As Int32

        System.Diagnostics.Debug.WriteLine("Begin ParseCommandLine(" & CommandLine & ")")

        'Parse the command line into arguments
        'Trim leading and trailing spaces from command line
        CmdLine = Trim(CommandLine)
        System.Diagnostics.Debug.WriteLine("Trimmed CmdLine to:" & CmdLine)

        ' Also false for Nothing, which VB compares as an empty string.
        Do While CmdLine > ""
            System.Diagnostics.Debug.WriteLine("Begin Do While CmdLine > """"")

            'Find the position of the equal sign
            System.Diagnostics.Debug.WriteLine("Search for equal sign")
            EqualPos = InStr(CmdLine, "=")
            System.Diagnostics.Debug.WriteLine("EqualPos:" & EqualPos)

            If EqualPos = 0 Then
                'No more equal signs.
                'Treat remainder of string as values
                System.Diagnostics.Debug.WriteLine("Equal sign not found")
                System.Diagnostics.Debug.WriteLine("Call ParseValuesOnly(" & CmdLine & ")")
                Dim v() As String
                v = ParseValuesOnly(CmdLine)
                System.Diagnostics.Debug.WriteLine("Begin For loop from 1 to " & UBound(v, 1))
                For i = 1 To UBound(v, 1)
                    ArgCount = ArgCount + 1
                    System.Diagnostics.Debug.WriteLine("Increment ArgCount to:" & ArgCount)
                    ReDim Preserve Args(ArgCount)
                    ' "-name" is an option with an empty value. Positional values get the names
                    ' P1, P2, and so on. NoParamCount is shared by both positional blocks, so
                    ' "a b x=1 c" gives P1=a, P2=b, x=1, P3=c.
                    If v(i).StartsWith("-") Then
                        Args(ArgCount).Param = Mid(v(i), 2)
                        Args(ArgCount).Value = ""
                    Else
                        NoParamCount = NoParamCount + 1
                        System.Diagnostics.Debug.WriteLine("Increment NoParamCount to:" & NoParamCount)
                        Args(ArgCount).Param = "P" & NoParamCount
                        Args(ArgCount).Value = v(i)
                    End If
                    System.Diagnostics.Debug.WriteLine("Write to Args:" & Args(ArgCount).Param & "," & Args(ArgCount).Value)
                Next
                System.Diagnostics.Debug.WriteLine("Exit Do")
                Exit Do

            ElseIf EqualPos = 1 Then
                'No parameter name. 
                System.Diagnostics.Debug.WriteLine("Equal sign found at position 1")
                ' A line starting with '=' has no name. Parsing stops there and the rest is
                ' ignored, but pairs already collected are kept.
                System.Diagnostics.Debug.WriteLine("Exit Do")
                Exit Do

            Else
                System.Diagnostics.Debug.WriteLine("Equal sign found at position " & EqualPos)
                System.Diagnostics.Debug.WriteLine("CmdLine:" & CmdLine)

                'Remove spaces to the left of the equal sign
                Do While InStr(EqualPos - 1, CmdLine, " ") = EqualPos - 1
                    System.Diagnostics.Debug.WriteLine(""" "" found at " & EqualPos - 1)
                    ' Drops one space just before the '=' and moves EqualPos back with it, so
                    ' "name  =v" becomes "name=v" after two passes. CmdLine is trimmed, so
                    ' position 1 is never a space and EqualPos stays at least 2.
                    CmdLine = Mid(CmdLine, 1, EqualPos - 2) & Mid(CmdLine, EqualPos)
                    System.Diagnostics.Debug.WriteLine("Remove "" "", new CmdLine:" & CmdLine)
                    EqualPos = EqualPos - 1
                    System.Diagnostics.Debug.WriteLine("Decrement EqualPos to:" & EqualPos)
                Loop

                ' Scan left from the character before '=' for the nearest space. Anything before
                ' it is positional values; the name starts right after it.
                PPos = EqualPos - 1
                ParamStartPos = 1
                System.Diagnostics.Debug.WriteLine("ParamStartPos initially set to:" & ParamStartPos)

                'Search for the closest unquoted space preceding the equal sign
                System.Diagnostics.Debug.WriteLine("Search for closest "" "" preceding equal sign at position " & EqualPos)

                Do While PPos > 0
                    If InStr(PPos, CmdLine, " ") = PPos Then
                        System.Diagnostics.Debug.WriteLine(""" "" found at position " & PPos)
                        ParamStartPos = PPos + 1
                        System.Diagnostics.Debug.WriteLine("ParamStartPos set to:" & ParamStartPos)
                        Exit Do
                    End If
                    PPos = PPos - 1
                Loop

                'If a space was found, parse off the text to the left of 
                'the spaces as unquoted values and remove them from 
                'the command line
                If ParamStartPos > 1 Then
                    ' For "a b name=v", TmpString is "a b" and CmdLine becomes "name=v".
                    TmpString = Trim(Mid(CmdLine, 1, ParamStartPos - 1))
                    System.Diagnostics.Debug.WriteLine("Place text to the left of ParamStartPos into WorkString:" & TmpString)
                    CmdLine = Mid(CmdLine, ParamStartPos)
                    System.Diagnostics.Debug.WriteLine("Place text starting at ParamStartPos into CmdLine, new CmdLine:" & CmdLine)
                    ' CmdLine has shifted left, so the old EqualPos no longer points at '='. It
                    ' must be found again before the value is parsed.
                    EqualPos = InStr(CmdLine, "=")
                    System.Diagnostics.Debug.WriteLine("Find equal sign again, set EqualPos to:" & EqualPos)
                    ParamStartPos = 1
                    System.Diagnostics.Debug.WriteLine("Set ParamStartPos to 1")
                    System.Diagnostics.Debug.WriteLine("Call ParseValuesOnly(" & TmpString & ")")
                    Dim v() As String
                    v = ParseValuesOnly(TmpString)
                    System.Diagnostics.Debug.WriteLine("Begin For loop from 1 to " & UBound(v, 1))
                    For i = 1 To UBound(v, 1)
                        ArgCount = ArgCount + 1
                        System.Diagnostics.Debug.WriteLine("Increment ArgCount to:" & ArgCount)
                        ReDim Preserve Args(ArgCount)
                        If v(i).StartsWith("-") Then
                            Args(ArgCount).Param = Mid(v(i), 2)
                            Args(ArgCount).Value = ""
                        Else
                            NoParamCount = NoParamCount + 1
                            System.Diagnostics.Debug.WriteLine("Increment NoParamCount to:" & NoParamCount)
                            Args(ArgCount).Param = "P" & NoParamCount
                            Args(ArgCount).Value = v(i)
                        End If
                        System.Diagnostics.Debug.WriteLine("Write to Args:" & Args(ArgCount).Param & "," & Args(ArgCount).Value)
                    Next

                End If

            End If

            'Remove spaces to right of equal sign
            Do While InStr(EqualPos + 1, CmdLine, " ") = EqualPos + 1
                System.Diagnostics.Debug.WriteLine(""" "" found at position " & EqualPos + 1)
                ' Removes spaces after '=' one at a time so the value starts at EqualPos+1. For
                ' example, "x=  5" becomes "x=5".
                CmdLine = Mid(CmdLine, 1, EqualPos) & Mid(CmdLine, EqualPos + 2)
                System.Diagnostics.Debug.WriteLine("Remove "" "", new CmdLine:" & CmdLine)
            Loop


            'Check for no value after parameter name
            If Len(CmdLine) = EqualPos Then
                System.Diagnostics.Debug.WriteLine("No value found after parameter name")
                ' "name=" with nothing after it is stored with an empty value. Nothing can remain
                ' on the line, so parsing ends.
                ArgCount = ArgCount + 1
                System.Diagnostics.Debug.WriteLine("Increment ArgCount to " & ArgCount)
                ReDim Preserve Args(ArgCount)
                Args(ArgCount).Param = Mid(CmdLine, 1, EqualPos - 1)
                Args(ArgCount).Value = ""
                System.Diagnostics.Debug.WriteLine("Write to Args:" & Args(ArgCount).Param & "," & Args(ArgCount).Value)
                System.Diagnostics.Debug.WriteLine("Exit Do")
                Exit Do
            End If

            'Search for end of parameter value 
            'If value begins with a quote, find matching quote

            System.Diagnostics.Debug.WriteLine("ValueEndPos initially set to 0")
            ' Reset on every pass. The quoted branch only sets a value when it finds a closing
            ' quote.
            ValueEndPos = 0
            If InStr(EqualPos + 1, CmdLine, """") = EqualPos + 1 Then
                System.Diagnostics.Debug.WriteLine(""" found at position " & EqualPos + 1)
                ' The end position includes the closing quote, so the stored value keeps both
                ' quotes. If no closing quote is found, this returns 0 and the space search below
                ' is used instead.
                ValueEndPos = InStr(EqualPos + 2, CmdLine, """")
                System.Diagnostics.Debug.WriteLine("End quote found, ValueEndPos:" & ValueEndPos)
            End If

            'No quoted value, search for next space, or end of command line
            If ValueEndPos = 0 Then
                ' The search starts at EqualPos+2 because EqualPos+1 is already known not to be a
                ' space. Subtracting 1 gives the last character of the value; -1 means no space,
                ' so the value runs to the end. For "x=5 y=6", EqualPos is 2, the space is at 4,
                ' and ValueEndPos is 3, giving "x=5".
                ValueEndPos = InStr(EqualPos + 2, CmdLine, " ") - 1
                If ValueEndPos = -1 Then
                    ValueEndPos = Len(CmdLine)
                End If
                System.Diagnostics.Debug.WriteLine("End of value at ValueEndPos:" & ValueEndPos)
            End If

            'Parse off the parameter/value pair and remove it from command line
            TmpString = Mid(CmdLine, 1, ValueEndPos)
            System.Diagnostics.Debug.WriteLine("Parameter/Value pair put in WorkString:" & TmpString)
            'If command line has whitespace after the 
            'value, remove it
            CmdLine = Trim(Mid(CmdLine, ValueEndPos + 1))
            System.Diagnostics.Debug.WriteLine("Place text starting at (ValueEndPos+1) into CmdLine, new CmdLine:" & CmdLine)

            'Write the parameter name and value to the output array
            ArgCount = ArgCount + 1
            System.Diagnostics.Debug.WriteLine("Increment ArgCount to " & ArgCount)
            ReDim Preserve Args(ArgCount)
            ' EqualPos is still valid inside TmpString because both start at position 1 of the
            ' same text.
            Args(ArgCount).Param = Mid(TmpString, 1, EqualPos - 1)
            Args(ArgCount).Value = Mid(TmpString, EqualPos + 1)
            System.Diagnostics.Debug.WriteLine("Write to Args:" & Args(ArgCount).Param & "," & Args(ArgCount).Value)

            System.Diagnostics.Debug.WriteLine("Loop")

        Loop

        System.Diagnostics.Debug.WriteLine("Return arguments")

        Return Args

    End Function 'ParseCommandLine

    '======================================================================
    ' NAME:         ParseValuesOnly
    ' PARAMETERS:   CommandLine  - Data Type: String
    ' RETURNS:      Values in an array of strings
    ' DESCRIPTION:  Parses values in a command line.
    '               Assumes command line contains values but no parameters.
    '               Command line elements must be separated either by 
    '               Whitespace or commas.
    '======================================================================
    Public Function ParseValuesOnly(ByVal CommandLine As String) As String()
        Dim ArgCount As Int32
        ' As in ParseCommandLine, slot 0 stays empty and values start at index 1.
        Dim Args(0) As String
        Dim CmdLine As String
        Dim i As Int32
        Dim WorkString As String
        Dim ValueEndPos As Int32

        'Parse the command line into arguments
        'Split the input string into arguments
        'based on whitespace
        CmdLine = CommandLine

        Do While CmdLine > ""

            'Scan for quoted values
            ValueEndPos = InStr(CmdLine, """")

            'If no quoted value in remainder of string,
            'split off elements based on whitespace
            If ValueEndPos = 0 Then
                Dim v() As String
                ' Split with no delimiter splits on single spaces. A run of spaces yields empty
                ' elements, which are skipped.
                v = Split(CmdLine)
                For i = 0 To UBound(v, 1)
                    If v(i) = "" Then Continue For
                    ArgCount = ArgCount + 1
                    ReDim Preserve Args(ArgCount)
                    Args(ArgCount) = v(i)
                Next
                Exit Do
            ElseIf ValueEndPos > 1 Then
                'Remove the quoted value and process any 
                'values to the left
                WorkString = Trim(Mid(CmdLine, 1, ValueEndPos - 1))
                ' After this, CmdLine starts with the opening quote, just as when the quote was at
                ' position 1.
                CmdLine = Trim(Mid(CmdLine, ValueEndPos))
                Dim v() As String
                v = Split(WorkString)
                For i = 0 To UBound(v, 1)
                    If v(i) = "" Then Continue For
                    ArgCount = ArgCount + 1
                    ReDim Preserve Args(ArgCount)
                    Args(ArgCount) = v(i)
                Next
            End If

            'Find the other end quote of the value
            ValueEndPos = InStr(2, CmdLine, """")

            'If no closing quote found, assume value continues
            'to end of command line
            If ValueEndPos = 0 Then
                ' An unclosed quote leaves the rest to be split on spaces. The opening quote stays
                ' attached to the first word.
                Dim v() As String
                v = Split(CmdLine)
                For i = 0 To UBound(v, 1)
                    If v(i) = "" Then Continue For
                    ArgCount = ArgCount + 1
                    ReDim Preserve Args(ArgCount)
                    Args(ArgCount) = v(i)
                Next
                Exit Do
            End If

            'Parse off the parameter/value pair and remove it 
            'from command line
            WorkString = Mid(CmdLine, 1, ValueEndPos)
            ' The quoted value is kept with its quotes. The rest is trimmed so the next pass
            ' starts at a non-space.
            CmdLine = Trim(Mid(CmdLine, ValueEndPos + 1))

            'Put value in args
            ArgCount = ArgCount + 1
            ReDim Preserve Args(ArgCount)
            Args(ArgCount) = WorkString

        Loop

        Return Args

    End Function 'ParseValuesOnly

    '======================================================================
    ' NAME:         ParseCommandFile
    ' PARAMETERS:   CommandFile - Data Type: The path to the command file
    ' DESCRIPTION:  Reads a command file and parses commands into arguments
    '======================================================================
    Public Function ParseCommandFile(ByVal CommandFile As String) As CmdLineArgs()
        Dim ArgCount As Int32
        Dim Args(0) As CmdLineArgs
        Dim FirstChar As String
        Dim TextLine As String
        Dim Sr As StreamReader
        Dim Arguments() As CmdLineArgs
        Dim i As Int32

        Try
            'Open the file to parse
            Sr = File.OpenText(CommandFile)

            Do While Sr.Peek <> -1

                ' Lines are trimmed first, so blank lines are skipped and comment markers may
                ' follow leading spaces.
                TextLine = Trim(Sr.ReadLine())
                If TextLine > "" Then

                    ' If the character in column 1 is a pound sign, 
                    ' or semicolon, or an apostrophe,
                    ' this is a comment.  Skip to the next line.

                    FirstChar = Mid(TextLine, 1, 1)
                    If (FirstChar = "#") OrElse (FirstChar = ";") Then
                        Continue Do
                    ElseIf (FirstChar = "'") Then
                        Continue Do
                    End If

                    ' Each line is parsed on its own, so positional numbering restarts per line.
                    ' Plain values on two lines both come back as P1.
                    Arguments = ParseCommandLine(TextLine)

                    ' Index 0 of the merged array stays empty, matching the convention of
                    ' ParseCommandLine.
                    For i = 1 To UBound(Arguments, 1) 'Write all args to parent array.
                        ArgCount = ArgCount + 1
                        ReDim Preserve Args(ArgCount)
                        Args(ArgCount).Param = Arguments(i).Param
                        Args(ArgCount).Value = Arguments(i).Value
                    Next

                End If

            Loop

            Sr.Close()

            Return Args

        Catch Ex As Exception
            Try
                ' Sr is still Nothing if OpenText failed. Close then throws, and the inner Catch
                ' swallows that.
                Sr.Close()
            Catch ExIgnore As Exception
                'Ignore errors on close
            End Try

            ' Only the message is kept. Callers get a plain Exception, not the original type or
            ' stack trace.
            Throw New Exception(Ex.Message)

        End Try

    End Function ' ParseCommandFile

End Module

End Namespace
