''' <summary>
''' Checks two domain calls end to end. The first gives AddToLogFile a temp path whose folders don't
''' exist yet, then reads back the message and the exception's type and text. The second needs the
''' CAS database: it seeds four access flags, clears test-u1's flags at H1 with an empty
''' PatientCode, and expects only two rows to survive: test-u1 at H2 and test-u2 at H1.
''' </summary>
Public Class DomainTests
    <Fact>
    Public Sub AddToLogFileCreatesTheFolderOfAnExplicitPath()
        Dim path As String = IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid().ToString(), "Errorlog", "Errorlog.txt")
        Call New GenFunction().AddToLogFile("Application_End test", New InvalidOperationException("the cause"), path, "")
        Dim log As String = IO.File.ReadAllText(path)
        Assert.Contains("Application_End test", log)
        Assert.Contains("System.InvalidOperationException: the cause", log)
    End Sub

    ' Needs the database that ./start creates; the connection string is the site's, from src/Web.config.
    <Fact>
    Public Sub RemoveFlagPatientInfoAccessRemovesOnlyThatUsersFlagsAtThatHospital()
        Using conn As New NpgsqlConnection(Configuration.ConfigurationManager.ConnectionStrings("CAS").ConnectionString)
            conn.Open()
            Dim run = Function(sql As String) New NpgsqlCommand(sql, conn).ExecuteScalar()
            run("DELETE FROM patient_info_access WHERE user_code IN ('test-u1', 'test-u2')")
            run("INSERT INTO patient_info_access VALUES ('test-u1', 'H1', 'P1'), ('test-u1', 'H1', 'P2'), ('test-u1', 'H2', 'P1'), ('test-u2', 'H1', 'P1')")
            Call New PatientBLL().RemoveFlagPatientInfoAccess("test-u1", "H1", "")
            ' Ordering string_agg by user_code puts test-u1's surviving row first, giving exactly
            ' "H2 test-u1,H1 test-u2".
            Assert.Equal("H2 test-u1,H1 test-u2", run("SELECT string_agg(ho_code || ' ' || user_code, ',' ORDER BY user_code) FROM patient_info_access WHERE user_code IN ('test-u1', 'test-u2')"))
        End Using
    End Sub
End Class
