' Parses a birth date string into a DateTime, accepting either an eight-character year-month-day
' form or a six-character day-month-two-digit-year form. The constructor runs the parse once and
' records whether it worked. Day, Month and Year read the parsed value, so callers should check
' DayExists first: after a failed parse those properties return 1, 1 and 1 from an unset DateTime.
Option Explicit On
Imports System.Globalization


Public Class DateOfBirth
    Private FullDOB As String
    Private sDay As String
    Private sMonth As String
    Private sYear As String
    Private BirthDate As DateTime
    Private BirthdaySet As Boolean


    Public ReadOnly Property Day() As Integer
        Get
            Return BirthDate.Day
        End Get
    End Property

    Public ReadOnly Property Month() As Integer
        Get
            Return BirthDate.Month
        End Get
    End Property

    Public ReadOnly Property Year() As Integer
        Get
            Return BirthDate.Year
        End Get
    End Property

    Public ReadOnly Property DayExists() As Boolean
        Get
            Return BirthdaySet
        End Get
    End Property


    'Constructors
    Public Sub New(ByVal sDate As String)

        BirthdaySet = ExtractDOB(sDate)

    End Sub
    Private Function ExtractDOB(ByVal sDate As String) As Boolean
        'Allowable birth date formats are: YYYYMMDD(First preference) or DDMMYY.
        If sDate = Nothing Then Return False
        sDate = sDate.Trim()
        If sDate.Length = 8 Then
            sYear = sDate.Substring(0, 4)
            sMonth = sDate.Substring(4, 2)
            sDay = sDate.Substring(6, 2)
        ElseIf sDate.Length = 6 Then
            sDay = sDate.Substring(0, 2)
            sMonth = sDate.Substring(2, 2)
            sYear = sDate.Substring(4, 2)
            If Not IsNumeric(sYear) Then Return False
            ' Two-digit years above the current year's last two digits go to the 1900s, and the
            ' rest go to the 2000s. For example, in a year ending in 25, "30" becomes 1930 and
            ' "10" becomes 2010.
            Dim twoDigitYear = DateTime.Now.Year Mod 100


            If sYear > twoDigitYear Then sYear = 19 & sYear
            ' This must come after the line above. A year already widened there, such as 1930, is
            ' no longer at or below the two-digit value, so it is not prefixed a second time.
            If sYear <= twoDigitYear Then sYear = 20 & sYear
        Else
            Return False
        End If

        Dim sDateString As String = sDay & "/" & sMonth & "/" & sYear

        Dim format As String
        Dim provider As CultureInfo
        format = "dd/MM/yyyy"
        provider = CultureInfo.InvariantCulture

        ' The exact invariant pattern rejects non-numeric parts and impossible dates such as
        ' 31/02, so a malformed eight-character input also ends up as False.
        If Date.TryParseExact(sDateString, format, provider, DateTimeStyles.None, BirthDate) Then
            Return True
        Else
            Return False
        End If

    End Function

End Class
