Namespace HelpersAutoprov

    ''' <summary>
    ''' Log files go where yoda.aspx writes its own: one file a day under the logs folder.
    ''' </summary>
    Public Class Log
        Private Const LogFolder As String = "C:\NinjaAutoprovAppData\logs\"

        Friend Shared Sub Write(ByVal fileName As String, ByVal source As String, ByVal message As String)
            HelpersObnorelPublic.Log.WriteLine(String.Format("{0}{1}_{2:yyyy-MM-dd}.log", LogFolder, fileName, Now), source, message)
        End Sub

        Public Shared Sub WriteLog(ByVal source As String, ByVal message As String)
            Write("errors", source, message)
        End Sub

        Public Shared Sub LicenseCheck(ByVal message As String)
            Write("Licensing\license_check", "LicenseCheck", message)
        End Sub

        Public Shared Sub LicenseCheckYoda(ByVal message As String)
            Write("Licensing\license_check_yoda", "LicenseCheck", message)
        End Sub

        Public Shared Sub LicenseValidation(ByVal licid As String, ByVal licenseKey As String, ByVal schemeGUID As String, ByVal reason As Enums.RegUnregReason)
            Write("Licensing\license_validation", "LicenseValidation", String.Join(vbTab, licid, licenseKey, schemeGUID, reason.ToString))
        End Sub

        Public Shared Sub Yoda(ByVal lines As ArrayList)
            Write("Licensing\yoda", "yoda.aspx", String.Join(vbCrLf, lines.ToArray))
        End Sub
    End Class

    Public Class TraceLog
        ''' <summary>
        ''' Writes the name of the method that called this one, with the key and the phone.
        ''' </summary>
        Public Shared Sub TraceLogCaller_LicenseKey(ByVal licenseKey As String, ByVal phoneId As String)
            Dim caller As String = New Diagnostics.StackTrace().GetFrame(1).GetMethod().Name
            Log.Write("Licensing\trace_license_key", caller, licenseKey & vbTab & phoneId)
        End Sub
    End Class

End Namespace
