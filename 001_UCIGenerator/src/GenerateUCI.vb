' Builds identifiers for COM callers from a URN, made either from a ready-made URN string or from
' name, birth date, gender code and optional suffix. MakeUCI joins the uppercase hex SHA-1 digest
' of the URN's base part with its one-letter suffix. GetURNFromComponents returns the unhashed
' base and suffix instead. Each entry point rethrows any exception raised while building the URN
' or reading its base part.
Imports System.Security.Cryptography


<Runtime.InteropServices.ComVisible(True)> _
Public Class GenerateUCI

    Public Function GetUCI(ByVal UrnID As String) As String

        Try
            Dim objURN As New URN(UrnID)


            Return MakeUCI(objURN)


        Catch ex As Exception

            Throw ex

        End Try

    End Function

    ''' <summary>
    ''' GenderCode is an Integer but goes into URN as text, so 2 becomes "2"; URN then decides
    ''' whether the code is accepted.
    ''' </summary>
    Public Function GetUCI(ByVal FirstName As String, ByVal LastName As String, ByVal DateOfBirth As String, ByVal GenderCode As Integer, Optional ByVal ID As String = Nothing) As String

        Try
            Dim objURN As New URN(FirstName, LastName, DateOfBirth, GenderCode, ID)
            GetUCI = MakeUCI(objURN)
            Return GetUCI

        Catch ex As Exception

            Throw ex

        End Try

    End Function

    Public Function GetUCIFromUrn(ByVal UrnID As String) As String

        Try
            Dim myurn As New URN(UrnID)
            Return MakeUCI(myurn)
        Catch ex As Exception
            Throw ex
        End Try

    End Function

    Public Function GetUCIFromComponents(ByVal FirstName As String, ByVal LastName As String, ByVal DateOfBirth As String, ByVal GenderCode As Integer, ByVal ID As String) As String
        Try
            Dim myurn As New URN(FirstName, LastName, DateOfBirth, GenderCode, ID)

            GetUCIFromComponents = MakeUCI(myurn)
            Return GetUCIFromComponents
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    Public Function GetURNFromComponents(ByVal FirstName As String, ByVal LastName As String, ByVal DateOfBirth As String, ByVal GenderCode As Integer, ByVal ID As String) As String
        Try
            Dim myurn As New URN(FirstName, LastName, DateOfBirth, GenderCode, ID)

            ' Reading BaseURN throws when the names, birth date or gender fail URN's minimum
            ' checks.
            Return myurn.BaseURN & myurn.URNSuffix

        Catch ex As Exception
            Throw ex
        End Try
    End Function

    Private Function MakeUCI(ByVal objURN As URN) As String

        MakeUCI = HashURN(objURN.BaseURN) & objURN.URNSuffix

    End Function

    Private Function HashURN(ByVal URN As String) As String
        Dim strHash As String
        strHash = ""

        Dim bytURN As Byte() = System.Text.Encoding.UTF8.GetBytes(URN)

        Dim objSHA1 = New SHA1CryptoServiceProvider()

        Dim bytResult As Byte() = objSHA1.ComputeHash(bytURN)

        For Each b As Byte In bytResult

            ' Each of the 20 digest bytes becomes two uppercase hex digits, for example 10 becomes
            ' "0A". This gives a 40-character hash before the suffix is appended.
            strHash = strHash + (b.ToString("X2"))

        Next

        HashURN = strHash

    End Function




End Class
