Namespace Cylaza.Sysatro.CAS.Domain
    Public Class PatientBLL
        ' Removes the flags that mark patient records as open by UserCode at HoCode; PatientCode "" means all of them.
        Public Sub RemoveFlagPatientInfoAccess(ByVal UserCode As String, ByVal HoCode As String, ByVal PatientCode As String)
            Using conn As New Npgsql.NpgsqlConnection(System.Configuration.ConfigurationManager.ConnectionStrings("CAS").ConnectionString)
                conn.Open()
                Using cmd As New Npgsql.NpgsqlCommand("DELETE FROM patient_info_access WHERE user_code = @user AND ho_code = @ho AND (@patient = '' OR patient_code = @patient)", conn)
                    cmd.Parameters.AddWithValue("user", UserCode)
                    cmd.Parameters.AddWithValue("ho", HoCode)
                    cmd.Parameters.AddWithValue("patient", PatientCode)
                    cmd.ExecuteNonQuery()
                End Using
            End Using
        End Sub
    End Class
End Namespace
