Imports System.IO
Imports System.Text.RegularExpressions

''' <summary>
''' Loads a delimited file into a DataTable whose column names come from the first line; every cell
''' is stored as a string.
''' </summary>
Public Class CSVImporter
    Private mCsvWriter As System.IO.StreamWriter
    Private mCsvReader As System.IO.StreamReader

    Public Function CSVtoDataTable(ByVal fileFullPath As String, ByVal delim As Char) As DataTable
        ' Create new DataTables.
        Dim CSVDataTable As New DataTable("tblFile")

        Try
            ' Open the file in a stream reader.
            mCsvReader = New StreamReader(fileFullPath, System.Text.Encoding.Default)

            Dim Line As String
            Dim i As Integer = 0

            ' Get The File's Columns
            Line = mCsvReader.ReadLine()
            ' An empty file or a repeated header name throws here, so the import returns Nothing.
            Dim Fields() As String = Line.Split(delim)
            For i = 0 To Fields.Length - 1
                CSVDataTable.Columns.Add(New DataColumn(Fields(i)))
            Next

            Dim Row As DataRow
            Dim matches As MatchCollection

            ' read the rest of file
            Do While mCsvReader.Peek <> -1
                ' Read the File
                Line = mCsvReader.ReadLine()

                Dim regex As Regex = New Regex(".*?""(.+?)""")

                ' Fancy regex safe comma removal to avoid quoted comma issues
                matches = regex.Matches(Line)
                For Each match As Match In matches
                    ' Delimiters inside quotes become "|" so the split below keeps quoted text
                    ' whole, e.g. a,"x,y",b and "x,y",b split into three and two fields.
                    Line = Line.Replace(match.Groups(1).Value, match.Groups(1).Value.Replace(delim, "|"))
                Next

                ' re-split with the fixed line
                Fields = Line.Split(delim)

                Row = CSVDataTable.NewRow

                ' Populate the Row with the Data
                For i = 0 To Fields.Length - 1
                    ' un-confuse the comma escape
                    For Each match As Match In matches
                        Fields(i) = Fields(i).Replace(match.Groups(1).Value.Replace(",", "|"), match.Groups(1).Value)
                        ' remove quotes that exist for no reason
                        Fields(i) = Fields(i).Replace(Chr(34), "")
                    Next

                    ' A row with more fields than header columns throws and fails the whole
                    ' import.
                    Row(i) = Fields(i)
                Next

                ' Add the populated Row to the collection of rows
                CSVDataTable.Rows.Add(Row)
            Loop

            ' return the data table
            Return CSVDataTable
        Catch ex As Exception
            ' Callers get Nothing instead of an exception and must check for it.
            Return Nothing
        Finally
            ' Cleanup
            ' The reader is still Nothing when the file could not be opened.
            If Not (mCsvReader Is Nothing) Then
                mCsvReader.Close()
                mCsvReader.Dispose()
            End If
        End Try

    End Function

End Class
