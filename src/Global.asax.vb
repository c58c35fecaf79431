' Handles the ASP.NET application and session lifecycle events. At start it gets a server ID from
' AppSecurity, reads License.lnc from the application root, and stores the raw license text and a
' license type in application state, with -1 marking a missing or unreadable license. Session
' start and end adjust a shared UserCount under the application lock, and session end also clears
' a patient-access flag for that session's user. Unhandled errors are logged and, when no debugger
' is attached, redirected to Errorpage.aspx with a message chosen by HTTP status.
Imports System.Web
Imports Cylaza.Sysatro.CAS.Domain
Imports Cylaza.Sysatro.Security
Namespace ASP
Public Class global_asax
    Inherits System.Web.HttpApplication

    Sub Application_Start(ByVal sender As Object, ByVal e As EventArgs)
        ' Fires when the application is started
        Dim oGen As New GenFunction
        Dim oApp As New AppSecurity
        Dim fileinfo As System.IO.FileInfo
        Dim reader As System.IO.StreamReader
        Application("UserCount") = 0
        Application("ServerUID") = oApp.GetServerUID()

        ' IDs shorter than 38 characters count as a failed lookup. Only LicenseData is reset here,
        ' so LicenseType stays unset on this path.
        If (Len(Application("ServerUID")) < 38) Then
            Call oGen.AddToLogFile("Unable to Obtain Server Unique ID. [" & Application("ServerUID") & "]", Nothing, "", "")
            Application("LicenseData") = ""
        Else
            Call oGen.AddToLogFile("ServerUID :" & Application("ServerUID"), Nothing, "", "")
            Try

                Dim oLicenseInfo As New LicenseInfo

                fileinfo = New System.IO.FileInfo(Server.MapPath("~") & "\License.lnc")
                ' If the file is absent, OpenText throws, and the Catch below sets LicenseData to
                ' empty, sets LicenseType to -1 and logs the failure.
                reader = fileinfo.OpenText()

                Application("LicenseData") = reader.ReadToEnd
                reader.Close()

                ' A Nothing result means the license text was not accepted for this server ID, and
                ' it gets the same -1 as a missing file.
                oLicenseInfo = oApp.GetLicenseInfo(Application("LicenseData"), Application("ServerUID"))
                If Not IsNothing(oLicenseInfo) Then
                    Application("LicenseType") = oLicenseInfo.LicenseType
                Else
                    Application("LicenseType") = -1
                End If
            Catch ex As Exception
                Application("LicenseData") = ""
                Application("LicenseType") = -1
                Call oGen.AddToLogFile("Unable to find License File. [" & Application("ServerUID") & "]", Nothing, "", "")
            End Try
        End If

    End Sub

    Sub Application_End()

        ' The shutdown reason is read from HttpRuntime's non-public static instance and fields by
        ' reflection. If that instance is Nothing, the handler returns without logging.
        Dim runtime As HttpRuntime = _
            GetType(HttpRuntime).InvokeMember( _
                "_theRuntime", _
                Reflection.BindingFlags.NonPublic Or _
                       Reflection.BindingFlags.Static Or _
                       Reflection.BindingFlags.GetField, _
                Nothing, _
                Nothing, _
                Nothing)
        If runtime Is Nothing Then
            Return
        End If

        Dim shutDownMessage As String = _
              runtime.GetType().InvokeMember("_shutDownMessage", _
                  Reflection.BindingFlags.NonPublic Or _
                  Reflection.BindingFlags.Instance Or _
                  Reflection.BindingFlags.GetField, _
                  Nothing, _
                  runtime, _
                  Nothing)
        Dim shutDownStack As String = _
              runtime.GetType().InvokeMember("_shutDownStack", _
                  Reflection.BindingFlags.NonPublic Or _
                  Reflection.BindingFlags.Instance Or _
                  Reflection.BindingFlags.GetField, _
                  Nothing, _
                  runtime, _
                  Nothing)

        Dim oGen As New GenFunction
        ' Unlike the other handlers, this one passes an explicit log path in the Errorlog folder
        ' under the application root.
        oGen.AddToLogFile("Application_End" & String.Format(vbCrLf & vbCrLf & "_shutDownMessage={0}" & vbCrLf & vbCrLf & "_shutDownStack={1}", shutDownMessage, shutDownStack), Nothing, System.Web.HttpRuntime.AppDomainAppPath() + "\Errorlog\Errorlog.txt", "")

    End Sub

    Sub Application_Error(ByVal sender As Object, ByVal e As EventArgs)

        Dim oGen As New GenFunction
        Dim ex As Exception = Server.GetLastError

        oGen.AddToLogFile("Application_Error :" + ex.ToString, Nothing, "", "")

        ' With a debugger attached, the error is left in place and no redirect happens.
        If Not Debugger.IsAttached Then
            Server.ClearError()
        Else
            Exit Sub
        End If

        ' This is an exact type match, so subclasses of HttpException get the generic message.
        If ex.GetType = GetType(HttpException) Then
            Select Case CType(ex, HttpException).GetHttpCode
                Case 404
                    Response.Redirect("~/Errorpage.aspx?Message=The page you requested is invalid.")
                Case 500
                    Response.Redirect("~/Errorpage.aspx?Message=Internal Server Error.")
                Case Else
                    Response.Redirect("~/Errorpage.aspx?Message=An error has occurred and we are sorry for any inconvenience. Please check application event log for details.")
            End Select
        Else
            Response.Redirect("~/Errorpage.aspx?Message=An error has occurred and we are sorry for any inconvenience. Please check application event log for details.")
        End If
    End Sub

    Sub Session_Start(ByVal sender As Object, ByVal e As EventArgs)
        ' Fires when the session is started
        Application.Lock()
        ' Val turns the stored Object into a number. The lock stops concurrent session starts from
        ' losing an increment.
        Application("UserCount") = Val(Application("UserCount")) + 1
        Application.UnLock()
    End Sub

    Sub Session_End(ByVal sender As Object, ByVal e As EventArgs)
        ' Fires when the session ends
        Application.Lock()
        Application("UserCount") = Val(Application("UserCount")) - 1
        Application.UnLock()
        Dim oPatientBll As New PatientBLL
        ' This uses the ending session's UserCode and HoCode values to clear that user's flag.
        oPatientBll.RemoveFlagPatientInfoAccess(Session("UserCode"), Session("HoCode"), "")
    End Sub

End Class
End Namespace
