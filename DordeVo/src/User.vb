''' <summary>
''' Wraps a login check in a result structure. AuthenticateUser fills Result with a new, empty
''' ValidateUserLogin. If anything in the Try block throws, it sets Success to False and stores the
''' exception's full text instead of letting the exception propagate.
''' </summary>
Public Class User
    Public Function AuthenticateUser() As ValidateUserLoginResult
        Dim retVal As New ValidateUserLoginResult()

        Try
            retVal.Result = New ValidateUserLogin


        Catch ex As Exception
            retVal.Success = False
            retVal.Exception = ex.ToString
        End Try

        Return retVal
    End Function

    Public Structure ValidateUserLogin
        Public objectSid As String
    End Structure

    Public Structure ValidateUserLoginResult
        Public Success As Boolean
        Public Exception As String
        Public Result As ValidateUserLogin
    End Structure
End Class
