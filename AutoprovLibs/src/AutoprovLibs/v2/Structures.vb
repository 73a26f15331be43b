Namespace AutoprovLibs.v2.Structures

    Public Class AutoprovProfile
        Public SchemeGUID As String
        ''' <summary>
        ''' Created empty, so a profile without parameters still gives a list to add from.
        ''' </summary>
        Public Params As New List(Of libParams.AprParam)
    End Class

    Public Class BrandParamSalt
        Public SchemeGUID As String
        Public SaltKey As String
    End Class

    Namespace Application
        <Serializable>
        Public Class HttpIncomingRequest
            ''' <summary>
            ''' Kept as a number rather than a Date.
            ''' </summary>
            Public timestamp As Long
            Public uri As String
            Public pathAndQuery As String
        End Class

        Public Class Token
            Public token As String
            Public timestamp As Long
        End Class
    End Namespace

    Namespace DB
        Public Class Scheme
            Public GUID As String = ""
            Public Description As String = ""
            Public validUntil As Date = New Date(1899, 12, 31)

            ''' <summary>
            ''' Built from the scheme's row; without a row, GUID stays "".
            ''' </summary>
            Public Sub New(ByVal dr As DataRow)
                ' Without a row, the initial values above remain: an empty GUID and Description,
                ' and the fixed early validUntil.
                If dr Is Nothing Then Return
                GUID = HelpersObnorelPublic.Common.NotNullValue(dr("GUID"), GetType(String))
                Description = HelpersObnorelPublic.Common.NotNullValue(dr("Description"), GetType(String))
                validUntil = HelpersObnorelPublic.Common.NotNullValue(dr("ValidUntil"), GetType(Date))
            End Sub
        End Class
    End Namespace

    ''' <summary>
    ''' The program's settings, read from config_{index}.xml in the working folder.
    ''' </summary>
    Public Class Config
        ''' <summary>
        ''' Nested so that the XML settings name the interaction type by member name.
        ''' </summary>
        Public Class Enums
            Public Enum InteractionType
                ''' <summary>
                ''' A member's name becomes part of the Application key "AppVarName_Interaction_"
                ''' &amp; name. PhoneCall looks that key up with the query's "type", so callers must
                ''' send exactly these names, e.g. type=IncomingCalls.
                ''' </summary>
                IncomingCalls
                OutgoingCalls
                ActionURLs
                RcUrl
            End Enum
        End Class

        Public Class Interaction
            Public Type As Enums.InteractionType
            Public URL As String
        End Class

        ''' <summary>
        ''' dbSync.PhoneLicensing.SyncLicenses takes the first entry whose Type is PhoneLicensing
        ''' and posts to its URL.
        ''' </summary>
        Public Class ServerSync
            Public Type As Sync.SyncType
            Public URL As String
            Public IsBgTask As Boolean
            Public BgTaskTimerInMinutes As Double
            Public SaveXmlResults As Boolean
            Public XmlResultsFolder As String
        End Class

        ''' <summary>
        ''' Application.SetApplicationGlobalVariable copies AllowCloseDbConnection, AutoBackup,
        ''' AutoBackupTimer and PollCounterTimer from config_0.xml into Application state.
        ''' </summary>
        Public DbBackupMaxCount As Integer
        Public LogLicenseValidation As Boolean
        Public AllowCloseDbConnection As Boolean
        Public AutoBackup As Boolean
        Public AutoBackupTimer As Integer
        Public PollCounterTimer As Integer
        Public Interactions As New List(Of Interaction)
        Public ServerSyncs As List(Of ServerSync)
    End Class

    Namespace Sync
        Public Enum SyncType
            ''' <summary>
            ''' The only sync type, so every ServerSync entry is a phone licence sync.
            ''' </summary>
            PhoneLicensing
        End Enum

        ''' <summary>
        ''' One recorded phone row deletion as sent to the sync peer, and the peer's answer for it.
        ''' </summary>
        Public Class SyncResult
            ''' <summary>
            ''' The key of the row in ninja_sync_phoneids_deleted. SyncLicenses marks the row sent
            ''' by this value.
            ''' </summary>
            Public GUID As String
            Public LicenseKey As String
            Public PhoneId As String
            ''' <summary>
            ''' False on the rows as they are sent out. Only the peer's answer sets it, and only
            ''' rows it sets True are marked sent.
            ''' </summary>
            Public Success As Boolean
        End Class
    End Namespace

End Namespace
