''' <summary>
''' Checks GenerateUCI's rules. An identifier is four name letters, an MMDDYY date, a gender digit
''' and a suffix letter. The UCI is a 40-hex-digit hash of the first eleven characters, followed by
''' the suffix. Bad input throws ApplicationException, and the last test covers the CSV importer.
''' </summary>
Public Class LibraryTests

    Private ReadOnly Generator As New UCI_Generator.GenerateUCI

    <Theory>
    <InlineData("Maria", "Lopez", "MRLP")>
    <InlineData("a1", "1bc", "A99C")>
    <InlineData("Ab", "1", "A999")>
    <InlineData("Élodie", "Nuñez", "EONN")>
    Public Sub NamePartsAreFirstAndThirdLetters(first As String, last As String, expected As String)
        ' Letters are the first and third of each name, uppercased without accents; a digit or a
        ' missing letter becomes 9, so "a1" gives A9 and "1bc" gives 9C.
        Assert.Equal(expected & "1207902U", Generator.GetURNFromComponents(first, last, "19901207", 2, ""))
    End Sub

    <Fact>
    Public Sub BirthDateIsReadAsYYYYMMDDOrDDMMYY()
        ' Eight digits are read as YYYYMMDD and six as DDMMYY; both come out as MMDDYY, so 071290
        ' gives 120790.
        Assert.Equal("MRLP1207902U", Generator.GetURNFromComponents("Maria", "Lopez", "071290", 2, ""))
        Assert.Equal("MRLP0101002U", Generator.GetURNFromComponents("Maria", "Lopez", "010100", 2, ""))
        ' An impossible day, a seven-digit date and an empty date all throw.
        For Each bad In {"19900230", "1990127", ""}
            Assert.Throws(Of ApplicationException)(Function() Generator.GetURNFromComponents("Maria", "Lopez", bad, 2, ""))
        Next
    End Sub

    <Fact>
    Public Sub OnlyGenderCodes12369Pass()
        For Each code In {1, 2, 3, 6, 9}
            Assert.Equal("MRLP120790" & code & "U", Generator.GetURNFromComponents("Maria", "Lopez", "19901207", code, ""))
        Next
        For Each code In {0, 4, 5, 12}
            Assert.Throws(Of ApplicationException)(Function() Generator.GetURNFromComponents("Maria", "Lopez", "19901207", code, ""))
        Next
    End Sub

    <Fact>
    Public Sub SuffixIsBlankOrOneLetter()
        ' No suffix gives U, and a suffix letter is uppercased.
        Assert.EndsWith("U", Generator.GetURNFromComponents("Maria", "Lopez", "19901207", 2, Nothing))
        Assert.EndsWith("Q", Generator.GetURNFromComponents("Maria", "Lopez", "19901207", 2, "q"))
        For Each bad In {"QQ", "1"}
            Assert.Throws(Of ApplicationException)(Function() Generator.GetURNFromComponents("Maria", "Lopez", "19901207", 2, bad))
        Next
    End Sub

    <Fact>
    Public Sub UCIIsSHA1OfTheIdentifierThenTheSuffix()
        Assert.Equal("A6C93E88FB23ECAEA425D0729B2BBC81E45FAE10U", Generator.GetUCI("Maria", "Lopez", "19901207", 2))
        ' Only the last character follows the suffix; the hash stays the same.
        Assert.Equal("A6C93E88FB23ECAEA425D0729B2BBC81E45FAE10X", Generator.GetUCIFromComponents("Maria", "Lopez", "19901207", 2, "x"))
        Assert.Equal("BEA8BC6261E3658EC184D82C8EFA045E0265E6BFU", Generator.GetUCI("ZEEL0101009"))
        Assert.Equal("BEA8BC6261E3658EC184D82C8EFA045E0265E6BFQ", Generator.GetUCIFromUrn("ZEEL0101009q"))
    End Sub

    <Fact>
    Public Sub IdentifierDateIsReadAsMMDDYY()
        Assert.Equal("7AD6129EDCE9F8370F17287067FC5B1B4CE8C806U", Generator.GetUCIFromUrn("JHSI0115801"))
        ' MRCR0315852 is the identifier built from row 3 of the ProgramTests data file, and its
        ' UCI matches that row's.
        Assert.Equal("6B1F4A6D0D654AB47AD2138A33A68BAE2C4019E8X", Generator.GetUCIFromUrn("MRCR0315852X"))
    End Sub

    ''' <summary>
    ''' A Feb 30 date, a leading digit, gender 4 and a ten-character identifier each throw.
    ''' </summary>
    <Theory>
    <InlineData("JHSI0230801")>
    <InlineData("1HSI0115801")>
    <InlineData("JHSI0115804")>
    <InlineData("JHSI011580")>
    Public Sub InvalidIdentifiersThrow(urn As String)
        Assert.Throws(Of ApplicationException)(Function() Generator.GetUCIFromUrn(urn))
    End Sub

    <Fact>
    Public Sub ImporterKeepsQuotedCommasWholeAndGivesNothingForAMissingFile()
        Dim csv = Path.GetTempFileName()
        ' Quoted fields keep their commas and lose their quotes, and the header row is not
        ' returned as data.
        File.WriteAllText(csv, "ID,First,Last" & vbLf & "1,""Smith, J"",Lopez" & vbLf & """7,8"",""Curie, M"",X" & vbLf)
        Dim table = New EUCI_Creator.CSVImporter().CSVtoDataTable(csv, ","c)
        Assert.Equal({"1", "Smith, J", "Lopez"}, table.Rows(0).ItemArray)
        Assert.Equal({"7,8", "Curie, M", "X"}, table.Rows(1).ItemArray)
        ' A missing file yields Nothing, not an exception.
        Assert.Null(New EUCI_Creator.CSVImporter().CSVtoDataTable(csv & ".missing", ","c))
    End Sub

End Class
