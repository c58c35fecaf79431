' Stand-in for the maker's licence library (Cylaza.Sysatro.Security), which can't be had:
' GetServerUID reads this machine's ID; GetLicenseInfo refuses every licence.
Namespace Cylaza.Sysatro.Security
    Public Class LicenseInfo
        Public LicenseType As Integer
    End Class

    Public Class AppSecurity
        ' This machine's ID from /etc/machine-id as a braced GUID, or a short reason when it can't be read.
        Public Function GetServerUID() As String
            Try
                Return New Guid(System.IO.File.ReadAllText("/etc/machine-id").Trim()).ToString("B").ToUpper()
            Catch ex As Exception
                Return "Unreadable /etc/machine-id"
            End Try
        End Function

        Public Function GetLicenseInfo(ByVal LicenseData As String, ByVal ServerUID As String) As LicenseInfo
            Return Nothing
        End Function
    End Class
End Namespace
