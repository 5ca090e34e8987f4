''' <summary>
''' Holds the parts of a base identifier, built either from name, birth date and gender or from an
''' existing 11- or 12-character identifier. KnownDataElements records which constructor ran.
''' </summary>
Public Class URN

    'Object represents all of the base components of a URN
    Public Const URN_LENGTH = 11
    Private mURNSuffix As String = "" 'Optional
    Private FirstName As String
    Private LastName As String
    Private DateOfBirth As UCI_Generator.DateOfBirth
    Private Gender As String
    Private KnownDataElements As Boolean = False 'Denotes if the data elements are known or not (Instantiated via the URN or by components)
    Private mURNID As String 'Base ID compromised of the 11 character URN

    Public Sub New(ByVal First_Name As String, ByVal Last_Name As String, ByVal DOB As String, ByVal GenderRFK As String, Optional ByVal ID As String = Nothing)
        '
        ' Construct by passing all 5 elements
        '

        FirstName = First_Name
        LastName = Last_Name
        Me.DateOfBirth = New DateOfBirth(DOB)
        Gender = GenderRFK
        ' This goes through the URNSuffix setter, so a blank ID becomes "U" and anything other
        ' than one letter throws here.
        URNSuffix = ID
        KnownDataElements = True

    End Sub

    Public Sub New(ByVal URN As String)
        '
        ' Construct by passing either an 11 character URN or 12 character URN + Suffix
        ' Everything else will cause an error
        ' Result = valid URN object, Public Exception
        '
        ExtractID(StripDiacritics(URN))
        ExtractSuffixIfPossible(StripDiacritics(URN))
        KnownDataElements = False

    End Sub

    Public Shared Function NewFromElements(ByVal First_Name As String, ByVal Last_Name As String, ByVal DOB As String, ByVal GenderRFK As String, Optional ByVal ID As String = Nothing) As URN

        NewFromElements = New URN(First_Name, Last_Name, DOB, GenderRFK, ID)

    End Function

    Public Property URNSuffix() As String
        Get

            ' Reading the suffix normalises the stored value, so a non-letter taken from a
            ' 12-character input comes back as "U".
            URNSuffix = MakeUniqueIdentiferPart()

        End Get
        Set(ByVal value As String)

            If value Is Nothing OrElse value = "" Then

                mURNSuffix = "U"
            ElseIf value.Length = 1 AndAlso Char.IsLetter(value(0)) Then

                mURNSuffix = value.ToUpper

            Else
                Throw New ApplicationException("URN Suffix can only be blank, or 1 character A-Z")
            End If
        End Set
    End Property

    Public ReadOnly Property BaseURN() As String

        Get

            ' Validation runs on every read, so invalid components throw here rather than in the
            ' constructor.
            If BaseInfoMeetsMinimumSpecs() = False Then
                Throw New ApplicationException("Client base information does not meet the minimum specifications.")

            End If

            If KnownDataElements Then

                'Known Data elements indcate that the object was instantiated by passing the individual components (Names, DOB, Gender)


                Dim FirstNamePart = MakeURNNamePart(FirstName).ToUpper
                Dim LastNamePart = MakeURNNamePart(LastName).ToUpper
                Dim DOBPart = MakeBirthDayPart()
                Dim GenderPart = MakeGenderPart()

                ' Always 11 characters: two two-character name codes, six date digits and one
                ' gender digit.
                Return FirstNamePart + LastNamePart + DOBPart + GenderPart

            Else

                'Otherwise an 11 character URN ID was passed as the sole component of the object
                Return StripDiacritics(mURNID)

            End If

        End Get

    End Property

    Private Sub ExtractSuffixIfPossible(ByVal PossibleURN As String)
        '
        'Tests whether PossibleURN contains both a valid 11 character URN ID and a 1 character suffix
        'If either condition is fasle no suffix is assigned
        'Result = URN Suffix Updated or not updated
        '
        If PossibleURN IsNot Nothing AndAlso PossibleURN.Length = 12 then

            ' Index 11 is the twelfth character. It is not checked here; the URNSuffix getter
            ' returns "U" for a non-letter.
            mURNSuffix = PossibleURN.Substring(URN_LENGTH, 1).ToUpper

        Else

            mURNSuffix = "U"

        End If

    End Sub

    Private Sub ExtractID(ByVal PossibleURN As String)
        '
        'Tests whether PossibleURN is at least a 11 character URN ID
        'If false, an error stating as much is returned
        'Result = URN ID Updated or Error returned
        '
        If PossibleURN IsNot Nothing AndAlso (PossibleURN.Length = URN_LENGTH Or PossibleURN.Length = 12) Then
            mURNID = PossibleURN.Substring(0, URN_LENGTH).ToUpper
        Else
            Throw New ApplicationException("Client base information does not meet the minimum specifications.")
        End If

    End Sub

    Private Function MakeURN() As String
        '
        'Creates a URN using the date elements passed to the object (Names, DOB and Gender) 
        'Result = An 11 character URN or error
        '
        MakeURN = BaseURN & MakeUniqueIdentiferPart()

    End Function

    ''' <summary>
    ''' Takes the first and third characters and puts "9" where either is not a letter. For example,
    ''' "ABCDE" gives "AC", "A1C" gives "A9" and the two-character "Ab" gives "A9".
    ''' </summary>
    Private Function MakeURNNamePart(ByVal NamePart As String) As String
        '
        'This is the algorithm that obtains two characteristics for an input string. It's initial use is to present the algorithm with a String from both the FirstName and LastName 
        '
        NamePart = StripDiacritics(NamePart)
        If NamePart.Length >= 3 Then
            'There are 3 or more characters in the NamePart
            If Char.IsLetter(NamePart.Chars(0)) AndAlso Char.IsLetter(NamePart.Chars(2)) Then
                MakeURNNamePart = NamePart.Substring(0, 1) & NamePart.Substring(2, 1)
            ElseIf Char.IsLetter(NamePart.Chars(0)) Then
                MakeURNNamePart = NamePart.Substring(0, 1) & "9"

            ElseIf Char.IsLetter(NamePart.Chars(2)) Then
                MakeURNNamePart = "9" & NamePart.Substring(2, 1)

            Else
                MakeURNNamePart = "99"
            End If
            Return MakeURNNamePart
        End If

        If NamePart.Length > 0 Then
            If Char.IsLetter(NamePart.Chars(0)) Then
                MakeURNNamePart = NamePart.Substring(0, 1) & "9"
            Else
                MakeURNNamePart = "99"
            End If
        Else

            MakeURNNamePart = ""

        End If
        Return MakeURNNamePart

    End Function

    Private Function MakeBirthDayPart() As String
        '
        'Creates a date string for the date component of the object
        'Result = MMDDYY or Exception Message
        '
        If BirthDateExists() = False Then
            Throw New ApplicationException("Birth date is invalid.")
        End If
        ' Gives month, day and two-digit year, each zero-padded. Month 3 gives "03", and years
        ' 1905 and 2005 both give "05".
        Return Format(Me.DateOfBirth.Month, "00") + Format(Me.DateOfBirth.Day, "00") + Format(CInt(Right(Me.DateOfBirth.Year.ToString, 2)), "00")

    End Function

    Private Function MakeGenderPart() As String
        '
        'Creates a gender character for the gender component of the object
        'Result = first character of the RFKCov Gender Code or Exception Message
        '

        If GenderIsValidCode() = False Then
            Throw New ApplicationException("Gender is invalid.")
        End If

        ' GenderIsValidCode already limits Gender to one character, so this takes the whole code.
        If Gender IsNot Nothing AndAlso Gender.Length <> 0 Then
            ' Guard against a zero length gender
            MakeGenderPart = Me.Gender.Substring(0, 1)
        End If

    End Function

    ''' <summary>
    ''' A suffix that is Nothing, empty or not a letter becomes "U", and the stored value is
    ''' rewritten in upper case.
    ''' </summary>
    Private Function MakeUniqueIdentiferPart() As String
        '
        'Creates a character to be used in the unique identifier nart of the UCI
        'Result = valid unique identifier part or ASCII 0x20
        '
        If mURNSuffix Is Nothing Then
            mURNSuffix = "U"
        End If

        If mURNSuffix.Length <= 0 OrElse Not Char.IsLetter(mURNSuffix.Substring(0, 1)) Then
            mURNSuffix = "U"
        End If

        mURNSuffix = mURNSuffix.ToUpper
        Return mURNSuffix

    End Function

    ''' <summary>
    ''' Each character is normalised to FormKD and only the first character of the result is kept,
    ''' so "é" becomes "e".
    ''' </summary>
    Private Shared Function StripDiacritics(ByVal text As String) As String
        '
        'Removes diacritics from any provided string.
        ''accent-stripping' alorithm taken from http://stackoverflow.com/questions/359827/ignoring-accented-letters-in-string-comparison
        'Result = Diacritic free string
        '
        Dim outpute As String = String.Empty
        Dim Formd As String = String.Empty
        If text Is Nothing Then Return Nothing
        For Each c As Char In text
            Formd = c.ToString().Normalize(System.Text.NormalizationForm.FormKD)
            If Formd.Length > 1 Then
                Formd = Formd.ToCharArray()(0).ToString()

            End If
            outpute += Formd
        Next c

        Return outpute

    End Function

    Private Function BirthDateExists() As Boolean
        '
        'Checks whether both day and date elements have been entered, with no test is performed to check 
        'against whether the values are valid
        'Result = True or False
        '
        Return Me.DateOfBirth.DayExists

    End Function

    ''' <summary>
    ''' For objects built from an identifier this calls ValidURN, which overwrites DateOfBirth and
    ''' Gender from the stored identifier.
    ''' </summary>
    Public Function BaseInfoMeetsMinimumSpecs() As Boolean
        '
        'Checks whether First Name, Last Name, Birth Date and Gender elements exist
        'Result = True or False
        '
        If KnownDataElements Then

            If BirthDateExists() = False OrElse FirstNameExists() = False OrElse GenderIsValidCode() = False OrElse LastNameExists() = False Then
                Return False

            Else

                Return True
            End If


        Else
            'Object instantiated by passing an 11 character URN ID
            Return ValidURN()

        End If

        

    End Function

    ''' <summary>
    ''' Checks the layout: characters 0-1 and 2-3 are name codes, 4-9 the date and 10 the gender
    ''' digit. mURNID is set only by the identifier constructor.
    ''' </summary>
    Public Function ValidURN() As Boolean
        '
        'Performs test on an instantiation by passing an % character URN ID
        'Result = True or False
        '
        If mURNID.Length = URN_LENGTH Then

            DateOfBirth = New DateOfBirth(mURNID.Substring(6, 2) & mURNID.Substring(4, 2) & mURNID.Substring(8, 2))
            Gender = mURNID.Substring(10, 1)

            ' A String passed where Char() is expected is converted to a character array of the
            ' same length.
            If ValidNameCode(mURNID.Substring(0, 2)) = False OrElse ValidNameCode(mURNID.Substring(2, 2)) = False OrElse BirthDateExists() = False OrElse GenderIsValidCode() = False Then
                Return False
            End If

            Return True
        Else
            Return False
        End If

    End Function

    Public Function FirstNameExists() As Boolean
        '
        'Performs test on First Name component
        'Result = True or False
        '
        Return StringExists(FirstName)

    End Function

    Public Function LastNameExists() As Boolean
        '
        'Performs test on Last Name component
        'Result = True or False
        '
        Return StringExists(LastName)

    End Function

    Private Function StringExists(ByVal TheString As String) As Boolean
        '
        'Performs a test to check if a string is null or Nothing
        'Result = True or False
        '
        If TheString Is Nothing OrElse TheString = "" Then
            Return False
        Else
            Return True
        End If

    End Function

    Public Function GenderIsValidCode() As Boolean
        '
        'Performs a test to check if the gender code is valid (ie in the list {1,2,3,6,9})
        'Result = True or False
        '
        If StringExists(Gender) = False Then
            Return False
        End If
        ' This is an exact string match, so "02" or " 2" are rejected.
        If Gender <> "1" AndAlso Gender <> "2" AndAlso Gender <> "3" AndAlso Gender <> "6" AndAlso Gender <> "9" Then
            Return False
        End If
        Return True

    End Function

    Public Function ValidNameCode(ByVal Code As Char()) As Boolean
        'Must be passed the value as an array of chars (ie a string split into an array)

        '
        'Performs a test to check if the name code is valid (ie each element is a letter or 9, as MakeURNNamePart gives)
        'Result = True or False
        '
        If Code.Length = 2 Then
            ' Each character may be a letter or "9" (character code 57), the filler that
            ' MakeURNNamePart uses.
            If (Char.IsLetter(Code(0)) OrElse Asc(Code(0)) = 57) AndAlso (Char.IsLetter(Code(1)) OrElse Asc(Code(1)) = 57) Then
                Return True
            End If
        End If
        Return False

    End Function

    ''' <summary>
    ''' Asc looks only at the first character. Only ASCII A-Z and a-z count, so accented letters
    ''' fail.
    ''' </summary>
    Public Function IsAlpha(ByVal strEval As String) As Boolean
        '
        'Performs a test to check if a character is an alpha (ie in the ranges {97 -122} or {65 - 90}
        'Result = True or False
        '

        If (Asc(strEval) >= 65 And Asc(strEval) <= 90) Or (Asc(strEval) >= 97 And Asc(strEval) <= 122) Then
            Return True
        End If
        Return False

    End Function

End Class
