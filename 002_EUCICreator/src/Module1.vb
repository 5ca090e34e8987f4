' Reads a comma-delimited CSV through CSVImporter, computes a UCI for each row and writes the
' first column and the UCI to a new CSV. Main gets the input path, file type and output path from
' the command line or from console prompts, then calls CreateCrossWalk, which runs ProcessData and
' then WriteOutput. For each row, ProcessData builds a UCI_Generator.URN either from an existing
' URN or from name, birth date and gender fields, and hashes BaseURN plus URNSuffix with the one
' shared Hasher. The Client field is replaced on every row, and ErrorCount adds up the failed rows
' over the whole run.
Imports UCI_Generator.GenerateUCI
Imports UCI_Generator.URN
Imports EUCI_Creator.My.Resources
Imports System.IO

Module Module1
    ''' <summary>
    ''' Shown when fewer than two arguments are given, and again when the file type matches neither
    ''' URN nor DATA.
    ''' </summary>
    Const ParameterMessage As String = "Usage: EUCI Creater.exe InputFile FileType OutputFile" & vbCrLf & _
                                       "InputFile: The full path the the CSV file to create E-UCI" & vbCrLf & _
                                       "FileType: URN or DATA. URN if the file includes calculated URNs. DATA = File includes Data Elements" & vbCrLf & _
                                       "OutputFile (Optional): The Full path to the output file. If not specified InputFile.Output will be used"
    Const DELIM As String = ","
    Const URN As String = "URN"
    Const DATA As String = "DATA"
    Const UCI As String = "UCI"
    Const SILENT_FLAG As String = "/silent"
    ''' <summary>
    ''' Takes the place of a trailing ".csv": "people.csv" becomes "people_output.csv", but
    ''' "people.txt" becomes "people.txt_output.csv".
    ''' </summary>
    Const OUTPUT_SUFFIX As String = "_output.csv"

    Private Hasher As New UCI_Generator.GenerateUCI
    Private Client As UCI_Generator.URN
    Private SilentMode As Boolean
    ''' <summary>
    ''' Counts rows whose URN construction or hashing threw. It is never reset, so the total covers
    ''' every row processed in this run.
    ''' </summary>
    Private ErrorCount As Integer = 0

    Sub Main(ByVal args() As String)
        Dim infile, outfile, FileType As String
        SilentMode = False

        ' Arguments are positional. The third is either /silent or an output path, and the fourth
        ' is checked only for /silent, so "in.csv URN /silent" keeps the default output path.
        If args.Length > 1 Then
            infile = args(0)
            FileType = args(1)

            ' The length check keeps Substring from getting a negative start. String.Compare is
            ' case-sensitive here, so "IN.CSV" becomes "IN.CSV_output.csv".
            If infile.Length > 4 Then
                If String.Compare(".csv", infile.Substring(infile.Length - 4, 4)) = 0 Then
                    outfile = infile.Substring(0, infile.Length - 4) + OUTPUT_SUFFIX
                Else
                    outfile = infile + OUTPUT_SUFFIX
                End If
            Else
                outfile = infile + OUTPUT_SUFFIX
            End If

            If args.Length > 2 Then
                If ((args(2).ToLower()) = SILENT_FLAG) Then
                    SilentMode = True
                Else
                    outfile = args(2)
                End If
            End If
            If args.Length > 3 Then
                If ((args(3).ToLower()) = SILENT_FLAG) Then
                    SilentMode = True
                End If
            End If
        Else
            Console.WriteLine(ParameterMessage)

            Console.WriteLine("Input File:")
            infile = Console.ReadLine()
            infile = infile.Replace(Chr(34), "") ' Remove the " that get sucked in from shift-right click copy-as-path

            Console.WriteLine("Input File File Type (URN, DATA):")
            FileType = Console.ReadLine()

            Console.WriteLine("Output File:")
            outfile = Console.ReadLine()

            ' A blank answer uses the same default naming as the command-line path.
            If outfile = "" Then
                If infile.Length > 4 Then
                    If String.Compare(".csv", infile.Substring(infile.Length - 4, 4)) = 0 Then
                        outfile = infile.Substring(0, infile.Length - 4) + OUTPUT_SUFFIX
                    Else
                        outfile = infile + OUTPUT_SUFFIX
                    End If
                Else
                    outfile = infile + OUTPUT_SUFFIX
                End If
            End If
        End If
        ' The Boolean result is not used, so a failure shows only through the console messages.
        CreateCrossWalk(infile, outfile, FileType)
        If (Not SilentMode) Then
            Console.WriteLine("Press Return to Exit")
            Console.ReadLine()
        End If
    End Sub

    Private Function CreateCrossWalk(ByVal InputFile As String, ByVal OutputFile As String, ByVal FileType As String) As Boolean
        ' read the file
        Dim CSV As New CSVImporter

        Dim InputTable As DataTable
        Try
            ' CSVtoDataTable returns Nothing for a file it can't open or read.
            InputTable = CSV.CSVtoDataTable(InputFile, DELIM)
        Catch ex As Exception
        End Try
        ' CSVtoDataTable returns Nothing on any read error, such as a locked file or a missing
        ' path.
        If InputTable Is Nothing Then
            Console.WriteLine("Importing CSV Failed, please make sure the file is closed, verify the input path, and try again")
            Return False
        End If

        Try
            Dim OutputTable As DataTable = ProcessData(InputTable, FileType)
            ' ProcessData returns Nothing for an unknown file type, and then no output file is
            ' created.
            If OutputTable Is Nothing Then Return False
            WriteOutput(OutputFile, OutputTable)
            Return True
        Catch e As Exception
            ' something is wrong process data will write the error message
            Throw e
        End Try
    End Function

    Private Function ProcessData(ByVal InputData As DataTable, ByVal FileType As String) As DataTable
        Try
            ' The first input column is treated as the record ID and copied under its own name.
            Dim IDColName As String = InputData.Columns(0).ColumnName
            Dim OutputTable As New DataTable

            OutputTable.Columns.Add(IDColName)
            OutputTable.Columns.Add(UCI)
            ' The URN column is created but nothing is assigned to it here, and WriteOutput writes
            ' only the first two columns.
            OutputTable.Columns.Add(URN)

            For Each InputRow As DataRow In InputData.Rows
                Dim OutputRow As DataRow = OutputTable.NewRow

                OutputRow(IDColName) = InputRow(IDColName)

                ' Upper-casing lets "urn" or "Data" match. An unknown type is only caught while a
                ' row is being processed, so an input with no data rows returns an empty table
                ' whatever the type.
                Select Case FileType.ToUpper
                    Case URN
                        ' URN files hold the existing URN in the second column.
                        OutputRow(UCI) = HashURNInput(InputRow(1))

                    Case DATA
                        ' DATA files must have at least five columns: ID, first name, last name,
                        ' DOB and gender code. With fewer columns an exception is raised here and
                        ' rethrown up through CreateCrossWalk.
                        OutputRow(UCI) = HashDataInput(InputRow(1), InputRow(2), InputRow(3), InputRow(4), "")

                    Case Else
                        Console.WriteLine(ParameterMessage)
                        Return Nothing
                End Select

                OutputTable.Rows.Add(OutputRow)
            Next

            If (ErrorCount > 0) Then
                Console.WriteLine("No UCI created for " & ErrorCount & " because records validation failed.")
            End If
            Return OutputTable
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    Private Function HashURNInput(ByVal sURN As String) As String
        Dim UCI As String
        Try
            ' A failing row still produces an output row, with an empty UCI.
            Client = New UCI_Generator.URN(sURN)

            Dim URN As String
            URN = Client.BaseURN + Client.URNSuffix
            UCI = Hasher.GetUCI(URN)
        Catch ex As Exception
            ErrorCount += 1
            UCI = ""
        End Try
        Return UCI
    End Function
    Private Function HashDataInput(ByVal FirstName As String, ByVal LastName As String, ByVal DOB As String, ByVal GenderCode As String, Optional ByVal Suffix As String = "") As String
        Dim UCI As String
        Dim URN As String
        Try
            Client = New UCI_Generator.URN(FirstName, LastName, DOB, GenderCode)
            If Suffix = "" Then
                URN = Client.BaseURN + Client.URNSuffix
            Else
                URN = Client.BaseURN + Client.URNSuffix
            End If

            UCI = Hasher.GetUCI(URN)
        Catch ex As Exception
            ErrorCount += 1
            UCI = ""
        End Try
        Return UCI
    End Function
    ''' <summary>
    ''' Builds a URN the same way as HashDataInput but returns it without hashing, and failures are
    ''' added to the same ErrorCount.
    ''' </summary>
    Private Function URNDataInput(ByVal FirstName As String, ByVal LastName As String, ByVal DOB As String, ByVal GenderCode As String, Optional ByVal Suffix As String = "") As String
        Dim URN As String
        Try
            Client = New UCI_Generator.URN(FirstName, LastName, DOB, GenderCode)
            If Suffix = "" Then
                URN = Client.BaseURN + Client.URNSuffix
            Else
                URN = Client.BaseURN + Client.URNSuffix
            End If
        Catch ex As Exception
            ErrorCount += 1
            URN = ""
        End Try
        Return URN
    End Function

    Private Sub WriteOutput(ByVal OutputFile As String, ByVal OutputTable As DataTable)
        Dim idColName As String
        Dim UCIColName As String

        Dim sw As StreamWriter
        Try
            idColName = OutputTable.Columns(0).ColumnName
            UCIColName = OutputTable.Columns(1).ColumnName

            ' The StreamWriter overwrites an existing file. The header row is the ID column name
            ' followed by "UCI".
            sw = New StreamWriter(OutputFile)
            sw.WriteLine(idColName & DELIM & UCIColName)

            For Each Row As DataRow In OutputTable.Rows
                sw.WriteLine(Row(idColName) & DELIM & Row(UCIColName))
            Next

            Console.WriteLine("Output File Created")
        Catch ex As Exception
            Throw ex
        Finally
            ' sw is still Nothing if the column lookup or the constructor threw.
            If Not (sw Is Nothing) Then
                sw.Close()
            End If
        End Try
    End Sub

End Module
