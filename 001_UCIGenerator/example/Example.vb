''' <summary>
''' Example client of GenerateUCI, in the place of the COM client that calls it in real use.
''' One argument: an 11- or 12-character identifier, whose UCI is printed. Four or five: first
''' name, last name, birth date, gender code and an optional suffix letter, whose identifier and
''' UCI are printed.
''' </summary>
Module Example

    Sub Main(ByVal args() As String)
        Dim Generator As New UCI_Generator.GenerateUCI
        Try
            If args.Length = 1 Then
                Console.WriteLine(Generator.GetUCIFromUrn(args(0)))
            ElseIf args.Length = 4 Or args.Length = 5 Then
                Dim Suffix As String = If(args.Length = 5, args(4), Nothing)
                Console.WriteLine(Generator.GetURNFromComponents(args(0), args(1), args(2), args(3), Suffix))
                Console.WriteLine(Generator.GetUCIFromComponents(args(0), args(1), args(2), args(3), Suffix))
            Else
                Console.WriteLine("Usage: UCIExample Identifier | FirstName LastName BirthDate GenderCode [Suffix]")
            End If
        Catch ex As Exception
            Console.WriteLine(ex.Message)
        End Try
    End Sub

End Module
