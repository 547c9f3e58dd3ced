' Keeps per-user update preferences and bookkeeping in application settings, and decides when an
' update check is due and whether a release found should be announced. The last check time and the
' last announced version are stored as strings. The policy functions take those strings and parse
' them, treating missing or unreadable values as a reason to check or to notify.
Option Strict Off
Option Explicit On

Imports System.ComponentModel
Imports System.Configuration
Imports System.Globalization
Imports System.Net.Http

Namespace Deployment
    Friend NotInheritable Class DeploymentSettings
        Inherits ApplicationSettingsBase

        ''' <summary>
        ''' One synchronized wrapper is created when the type loads and is handed out through
        ''' Default, so all callers share the same settings object.
        ''' </summary>
        Private Shared ReadOnly Instance As DeploymentSettings =
            CType(SettingsBase.Synchronized(New DeploymentSettings()), DeploymentSettings)

        Private Sub New()
        End Sub

        Friend Shared ReadOnly Property [Default] As DeploymentSettings
            Get
                Return Instance
            End Get
        End Property

        <UserScopedSetting()>
        <DefaultSettingValue("")>
        Public Property UtilityRoot As String
            Get
                Return CStr(Me("UtilityRoot"))
            End Get
            Set(value As String)
                Me("UtilityRoot") = value
            End Set
        End Property

        <UserScopedSetting()>
        <DefaultSettingValue("True")>
        Public Property AutoCheckUpdates As Boolean
            Get
                Return CBool(Me("AutoCheckUpdates"))
            End Get
            Set(value As Boolean)
                Me("AutoCheckUpdates") = value
            End Set
        End Property

        ''' <summary>
        ''' Kept as text and read back by UpdateNotificationPolicy.IsDue, which parses it with the
        ''' invariant culture and round-trip kind.
        ''' </summary>
        <UserScopedSetting()>
        <DefaultSettingValue("")>
        Public Property LastUpdateCheckUtc As String
            Get
                Return CStr(Me("LastUpdateCheckUtc"))
            End Get
            Set(value As String)
                Me("LastUpdateCheckUtc") = value
            End Set
        End Property

        <UserScopedSetting()>
        <DefaultSettingValue("")>
        Public Property LastNotifiedVersion As String
            Get
                Return CStr(Me("LastNotifiedVersion"))
            End Get
            Set(value As String)
                Me("LastNotifiedVersion") = value
            End Set
        End Property
    End Class

    Friend NotInheritable Class UpdateNotificationPolicy
        Private Shared ReadOnly CheckInterval As TimeSpan = TimeSpan.FromHours(1)

        Private Sub New()
        End Sub

        ''' <summary>
        ''' Empty or unparseable text counts as due; otherwise both times are compared in UTC, e.g.
        ''' a last check at 10:00Z is not due at 10:59Z but is due at 11:00Z.
        ''' </summary>
        Friend Shared Function IsDue(lastCheckUtc As String, nowUtc As DateTime) As Boolean
            Dim parsedValue As DateTime
            If String.IsNullOrWhiteSpace(lastCheckUtc) OrElse
               Not DateTime.TryParse(lastCheckUtc,
                                      CultureInfo.InvariantCulture,
                                      DateTimeStyles.RoundtripKind,
                                      parsedValue) Then
                Return True
            End If

            parsedValue = parsedValue.ToUniversalTime()
            Dim comparableNow = If(nowUtc.Kind = DateTimeKind.Utc, nowUtc, nowUtc.ToUniversalTime())
            ' A stored time later than now, for example after the clock is set back, makes the
            ' check due at once instead of waiting.
            If parsedValue > comparableNow Then Return True
            Return comparableNow - parsedValue >= CheckInterval
        End Function

        ''' <summary>
        ''' Notifies only for a release newer than the running version and, when a last notified
        ''' version parses, newer than that too; e.g. current 1.2 with 1.3 already notified returns
        ''' False for 1.3 and True for 1.4.
        ''' </summary>
        Friend Shared Function ShouldNotify(releaseVersion As Version,
                                            currentVersion As Version,
                                            lastNotifiedVersionString As String) As Boolean
            If releaseVersion Is Nothing Then Throw New ArgumentNullException(NameOf(releaseVersion))
            If currentVersion Is Nothing Then Throw New ArgumentNullException(NameOf(currentVersion))
            If releaseVersion <= currentVersion Then Return False

            Dim lastNotifiedVersion As Version = Nothing
            If Not String.IsNullOrWhiteSpace(lastNotifiedVersionString) AndAlso
               Version.TryParse(lastNotifiedVersionString, lastNotifiedVersion) Then
                Return releaseVersion > lastNotifiedVersion
            End If

            Return True
        End Function
    End Class
End Namespace
