Namespace HelpersAutoprov

    ''' <summary>
    ''' The product's licence, kept in license.xml in the working folder.
    ''' </summary>
    Public Class XLicense
        ''' <summary>
        ''' A relative name, resolved against the process working folder.
        ''' </summary>
        Private Const LicenseFile As String = "license.xml"

        Public Class Enums
            Public Enum ServerType
                ''' <summary>
                ''' Written to license.xml by member name.
                ''' </summary>
                SERVER_TYPE_STANDALONE
                SERVER_TYPE_PRIMARY
            End Enum
        End Class

        Public Class LicMasterLicenseOnlineCheck
            Public Enabled As Boolean
            Public URL As String
            Public TimerMinutes As Double
            Public FailuresCounter As Integer
            Public MaxFailuresEnabled As Integer
        End Class

        Public Class LicPrimaryServer
            Public ServerGUID As String
            Public AutoprovURL As String
        End Class

        Public Class Lic
            ''' <summary>
            ''' ReadPhoneParams passes this salt to IncomingParams.Poll on every phone request.
            ''' </summary>
            Public saltKey As String
            Public serverType As Enums.ServerType
            Public customerGUID As String
            ''' <summary>
            ''' Sent as server_guid when SyncLicenses posts deletions to the sync peer.
            ''' </summary>
            Public serverGUID As String
            Public autoprovURL As String
            Public enableFallback As Boolean
            Public forceIsDemo As Boolean
            ''' <summary>
            ''' Created here so that a license.xml without these elements still deserializes to
            ''' usable empty objects.
            ''' </summary>
            Public MasterLicenseOnlineCheck As New LicMasterLicenseOnlineCheck
            Public PrimaryServers As New List(Of LicPrimaryServer)
        End Class

        Public Shared Function GetLicense() As Lic
            Using fs As New IO.FileStream(LicenseFile, IO.FileMode.Open, IO.FileAccess.Read)
                ' XML that does not match Lic makes Deserialize throw InvalidOperationException.
                Return New Xml.Serialization.XmlSerializer(GetType(Lic)).Deserialize(fs)
            End Using
        End Function

        Public Shared Sub RewriteLicense(ByVal lic As Lic)
            ' FileMode.Create truncates an existing license.xml, so the file holds only this
            ' serialized licence afterwards.
            Using fs As New IO.FileStream(LicenseFile, IO.FileMode.Create, IO.FileAccess.Write)
                Dim x As New Xml.Serialization.XmlSerializer(GetType(Lic))
                x.Serialize(fs, lic)
            End Using
        End Sub
    End Class

End Namespace
