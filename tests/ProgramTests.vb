''' <summary>
''' Runs the built EUCICreator program as a child process against CSV files in a temp folder, then
''' checks its console output and the ID,UCI file it writes. Arguments are the input file, the
''' record type, an optional output path and /silent; with no arguments, the answers come through
''' stdin.
''' </summary>
Public Class ProgramTests

    ''' <summary>
    ''' xUnit makes a new instance per test, so each test has its own folder, and the file check in
    ''' the last test depends on that.
    ''' </summary>
    Private ReadOnly Folder As String = Directory.CreateTempSubdirectory().FullName

    ''' <summary>
    ''' Stdin is closed after writing so prompts see end of input, and output is read before
    ''' WaitForExit so a full pipe cannot stall the child. Exit code 0 is required even when the
    ''' input fails.
    ''' </summary>
    Private Function Run(stdin As String, ParamArray args() As String) As String
        Dim info As New ProcessStartInfo("dotnet") With {.RedirectStandardInput = True, .RedirectStandardOutput = True}
        info.ArgumentList.Add(Path.Combine(AppContext.BaseDirectory, "EUCICreator.dll"))
        For Each arg In args
            info.ArgumentList.Add(arg)
        Next
        Using program = Process.Start(info)
            program.StandardInput.Write(stdin)
            program.StandardInput.Close()
            Dim output = program.StandardOutput.ReadToEnd()
            program.WaitForExit()
            Assert.Equal(0, program.ExitCode)
            Return output
        End Using
    End Function

    Private Function Input(ParamArray lines() As String) As String
        Dim inFile = Path.Combine(Folder, "in.csv")
        File.WriteAllLines(inFile, lines)
        Return inFile
    End Function

    <Fact>
    Public Sub URNFileGivesIDAndUCI()
        Dim output = Path.Combine(Folder, "out.csv")
        ' A lowercase type is accepted, and row 4's Feb 30 date leaves its UCI empty.
        Run("", Input("ID,URN", "2,ZEEL0101009", "3,JHSI0115801", "4,JHSI0230801"), "urn", output, "/silent")
        Assert.Equal({"ID,UCI", "2,BEA8BC6261E3658EC184D82C8EFA045E0265E6BFU", "3,7AD6129EDCE9F8370F17287067FC5B1B4CE8C806U", "4,"}, File.ReadAllLines(output))
    End Sub

    <Fact>
    Public Sub DataFileGivesIDAndUCIAndCountsFailures()
        ' With no output argument, results go to in_output.csv; row 2's empty first name is the
        ' one counted failure.
        Dim stdout = Run("", Input("ID,First,Last,DOB,Gender", "1,Maria,Lopez,19901207,2", "2,,Lopez,19901207,2", "3,Marie,Curie,150385,2"), "DATA", "/silent")
        Assert.Contains("No UCI created for 1 because records validation failed.", stdout)
        Assert.Equal({"ID,UCI", "1,A6C93E88FB23ECAEA425D0729B2BBC81E45FAE10U", "2,", "3,6B1F4A6D0D654AB47AD2138A33A68BAE2C4019E8U"}, File.ReadAllLines(Path.Combine(Folder, "in_output.csv")))
    End Sub

    <Fact>
    Public Sub WithoutArgumentsItAsksForTheInputs()
        Dim inFile = Input("ID,URN", "2,ZEEL0101009")
        Dim stdout = Run(inFile & vbLf & "URN" & vbLf & vbLf & vbLf)
        Assert.Contains("Usage:", stdout)
        Assert.Equal({"ID,UCI", "2,BEA8BC6261E3658EC184D82C8EFA045E0265E6BFU"}, File.ReadAllLines(Path.Combine(Folder, "in_output.csv")))
    End Sub

    <Fact>
    Public Sub UnreadableFileOrUnknownTypeWritesNothing()
        Assert.Contains("Importing CSV Failed", Run("", Path.Combine(Folder, "missing.csv"), "URN", "/silent"))
        Assert.Contains("Importing CSV Failed", Run("", Input(), "URN", "/silent"))
        Assert.Contains("Usage:", Run("", Input("ID,URN", "2,ZEEL0101009"), "XYZ", "/silent"))
        ' Only the input remains, so no failing run wrote an output file.
        Assert.Equal({"in.csv"}, Directory.GetFiles(Folder).Select(Function(f) Path.GetFileName(f)))
    End Sub

End Class
