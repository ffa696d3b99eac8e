Imports System.Reflection
Imports DotNetNuke.Common.Utilities
Imports System.Xml.Serialization
Imports Welnovel.DNN.Modules.DMX.Services.Logging
Imports System.Data
Imports System.Web.HttpContext
Imports Welnovel.DNN.Modules.DMX.Common
Imports Welnovel.DNN.Modules.DMX.Common.Settings
Imports Welnovel.DNN.Modules.DMX.Data

Namespace Services.Licensing
    ''' <summary>
    ''' Holds one installation's licence, checks it against its signature, dates and portal count,
    ''' and keeps the result in the data cache. GetLicense returns the cached instance or builds
    ''' one: the constructor reads the six managed settings and then calls Revalidate, which fills
    ''' the IsValid, Expired, PortalsExceeded, ServiceExceeded, TemporaryLicense and Activated flags
    ''' and the status message. ParseKeyIntoLicense in LicenseController splits an activation key
    ''' into Expires, ServiceUntil, MaxPortals and Signature, revalidates, and only when the result
    ''' is valid calls UpdateSettings, which saves the settings and puts the instance back in the
    ''' cache.
    ''' </summary>
    <Serializable()>
    Public Class License
        Inherits DMXSettingsTable

#Region "Variable Definitions"
        Private _email As String = ""
        Private _invoice As String = ""
        ''' <summary>
        ''' Defaults to 30 days after the object is built, in the "u" universal sortable format, and
        ''' is replaced by any stored Expires value.
        ''' </summary>
        Private _expires As String = Now().AddDays(30).ToUniversalTime.ToString("u")
        Private _serviceUntil As String = Now().AddDays(30).ToUniversalTime.ToString("u")
        ''' <summary>
        ''' Revalidate compares this with the DMX portal count only when it is above zero.
        ''' </summary>
        Private _maxPortals As Integer = 50
        Private _metaBasePath As String = ""
        Private _signature As String = ""
        Private _isValid As Boolean = False
        Private _expired As Boolean = False
        Private _isLocalHost As Boolean = False
        Private _portalsExceeded As Boolean = False
        Private _temporaryLicense As Boolean = False
        Private _activated As Boolean = False
        Private _statusMessage As String = ""
        Private _serviceExceeded As Boolean = False

        Private _product As String = "DMX"

        Private ReadOnly _assemblyDate As Date = DateSerial(2026, 3, 1) 'This should be updated with each new release

#End Region

#Region "Serialization Methods"
        Protected Sub New(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext)
            MyBase.New(info, context)
        End Sub
        ''' <summary>
        ''' Revalidate runs after the GetSetting calls so that it sees whatever they place in the
        ''' properties.
        ''' </summary>
        Public Sub New()
            MyBase.New(-1)

            GetSetting("Email", Email)
            GetSetting("Invoice", Invoice)
            GetSetting("Expires", Expires)
            GetSetting("ServiceUntil", ServiceUntil)
            GetSetting("MaxPortals", MaxPortals)
            GetSetting("Signature", Signature)

            Revalidate()

            ' APPL_MD_PATH is the IIS metabase path server variable. With no current request, the
            ' exception is swallowed and the path stays empty.
            Try
                _metaBasePath = Current.Request.Params("APPL_MD_PATH")
            Catch ex As Exception
            End Try
        End Sub
#End Region

#Region "Business Methods"
        Private Shared Function CacheKey() As String
            Return "DMX_License_1"
        End Function
        ''' <summary>
        ''' Every caller shares one instance under a fixed cache key. After a cache miss, the new
        ''' licence is built and validated before it is stored.
        ''' </summary>
        Public Shared Function GetLicense() As License
            Dim _clientList As License = DataCache.GetCache(CacheKey())
            If _clientList Is Nothing Then
                _clientList = New License()
                DataCache.SetCache(CacheKey(), _clientList)
            End If
            Return _clientList
        End Function

#End Region

#Region "DMXSettingsTable Implementation"
        Public Overrides ReadOnly Property SettingPrefix As String
            Get
                Return ""
            End Get
        End Property
        Public Overrides ReadOnly Property ManagedKeys As String()
            Get
                Return {"Email", "Invoice", "Expires", "ServiceUntil", "MaxPortals", "Signature"}
            End Get
        End Property
        Public Overrides Sub UpdateSettings()
            SetSetting("Email", Email)
            SetSetting("Invoice", Invoice)
            SetSetting("Expires", Expires)
            SetSetting("ServiceUntil", ServiceUntil)
            SetSetting("MaxPortals", MaxPortals.ToString)
            SetSetting("Signature", Signature)
            SaveSettings()
            ' Storing this instance again means that later GetLicense calls return the saved
            ' values.
            DataCache.SetCache(CacheKey(), Me)
        End Sub
#End Region

#Region "License Utilities"
        Public Overrides Function ToString() As String
            Return "[" & Email & "][" & Invoice & "][" & InstallationIdentification & "][" & Expires & "][" & ServiceUntil & "][" & MaxPortals.ToString & "][" & MetabasePath & "][" & _product & "]"
        End Function
        ''' <summary>
        ''' This is the text that Revalidate checks the signature against. It matches ToString
        ''' except that it leaves out MetabasePath, so the signature does not depend on that path.
        ''' </summary>
        Public Function Key() As String
            Return "[" & Email & "][" & Invoice & "][" & InstallationIdentification & "][" & Expires & "][" & ServiceUntil & "][" & MaxPortals.ToString & "][" & _product & "]"
        End Function
        Public Function ToEncryptedString() As String
            Return Common.Encrypt(ToString)
        End Function
        ''' <summary>
        ''' Builds an HTML fragment. The trial, expiry, service and portal lines are added only when
        ''' the licence is valid.
        ''' </summary>
        Public Function Status() As String
            Dim strStatus As String = ""
            strStatus &= "Status: " & StatusMessage & "<br />"
            strStatus &= "Account: " & Email & "<br />"
            strStatus &= "Invoice: " & Invoice & "<br />"
            strStatus &= "Activated: " & IIf(IsValid, "Yes", "No") & "<br />"
            If IsValid Then
                strStatus &= "Is Trial License: " & IIf(Invoice = "TRIAL", "Yes", "No") & "<br />"
                strStatus &= "Expired: " & IIf(Expired, "Yes", "No") & "<br />"
                strStatus &= "Expires: " & ExpiresDate.ToString("D") & "<br />"
                strStatus &= "Service Until: " & ServiceUntilDate.ToString("D") & "<br />"
                strStatus &= "Max Portals: " & MaxPortals & "<br />"
            End If
            Return strStatus
        End Function
        ''' <summary>
        ''' Its field order, [Expires][ServiceUntil][MaxPortals][Signature], is the order that
        ''' ParseKeyIntoLicense reads back.
        ''' </summary>
        Public Function ActivationString() As String
            Return "[" & Expires & "][" & ServiceUntil & "][" & MaxPortals.ToString & "][" & Signature & "]"
        End Function
        Public Sub Revalidate()

            LoggingController.LogMessage(SimpleLogger.Level.Debug, "Key: {0}", Key)
            ' A correct signature over Key is the starting point for validity, and each later
            ' check can only clear it, except the localhost check at the end.
            _activated = Common.VerifySignature(Key, Signature)
            _isValid = _activated
            ' Year 2000 or earlier counts as no expiry date, so only a real date that has passed
            ' marks the licence expired.
            If ExpiresDate.Year > 2000 And ExpiresDate < Now() Then
                ' if expire date is set & expire date passed
                _expired = True
                _isValid = False
            End If
            If MaxPortals > 0 Then
                If DataProvider.Instance.NumberOfDMXPortals() > MaxPortals Then
                    _portalsExceeded = True
                    _isValid = False
                End If
            End If
            ' An expiry year from 2001 to 2999 makes the licence temporary. For example, Expires
            ' "2030-01-01 00:00:00Z" is temporary, so the service check is skipped. "3000-01-01
            ' 00:00:00Z" is not temporary, so its ServiceUntil date is compared with the release
            ' date.
            _temporaryLicense = ExpiresDate.Year > 2000 And ExpiresDate.Year < 3000
            If ServiceUntilDate.Year > 2000 And Not _temporaryLicense Then
                'Checks to see if the serviceUntilDate has been exceeded at assembly release
                _serviceExceeded = ServiceUntilDate < _assemblyDate
                If _serviceExceeded Then
                    'But also makes sure that the user has not renewed the service
                    _isValid = _isValid And ServiceUntilDate < _assemblyDate.AddMonths(1)
                End If
            End If
            ' The message is chosen in priority order: portals exceeded, expired, service
            ' exceeded, activated, and otherwise the host error text. A localisation failure
            ' leaves the exception text as the message.
            Try
                If PortalsExceeded Then
                    _statusMessage = String.Format(DotNetNuke.Services.Localization.Localization.GetString("LicensePortalsExceeded", "DesktopModules/Welnovel/DMX/App_LocalResources/SharedResources"), MaxPortals)
                ElseIf Expired Then
                    _statusMessage = String.Format(DotNetNuke.Services.Localization.Localization.GetString("LicenseExpired", "DesktopModules/Welnovel/DMX/App_LocalResources/SharedResources"), Expires)
                ElseIf ServiceExceeded Then
                    _statusMessage = String.Format(DotNetNuke.Services.Localization.Localization.GetString("LicenseServiceExceeded", "DesktopModules/Welnovel/DMX/App_LocalResources/SharedResources"), ServiceUntilDate)
                ElseIf Activated Then
                    _statusMessage = String.Format(DotNetNuke.Services.Localization.Localization.GetString("LicenseActivated", "DesktopModules/Welnovel/DMX/App_LocalResources/SharedResources"), Expires)
                Else
                    _statusMessage = DotNetNuke.Services.Localization.Localization.GetString("LicenseErrorHost", "DesktopModules/Welnovel/DMX/App_LocalResources/SharedResources")
                End If
            Catch ex As Exception
                _statusMessage = ex.Message
            End Try
            Try
                ' A local request to the host "localhost" makes the licence valid whatever the
                ' checks above found, and a suffix is added to the message. Outside a request, the
                ' exception is swallowed.
                If Current().Request.IsLocal AndAlso Current().Request.Url.Host.ToLower = "localhost" Then
                    _isValid = True
                    _isLocalHost = True
                    _statusMessage &= "(" & DotNetNuke.Services.Localization.Localization.GetString("ValidLocalHost", "DesktopModules/Welnovel/DMX/App_LocalResources/SharedResources") & ")"
                End If
            Catch ex As Exception

            End Try
        End Sub
#End Region

#Region "Properties"
        Public Property Email() As String
            Get
                Return _email
            End Get
            Set(ByVal value As String)
                _email = value
            End Set
        End Property
        Public Property Invoice() As String
            Get
                Return _invoice
            End Get
            Set(ByVal value As String)
                _invoice = value
            End Set
        End Property
        Public Property Expires() As String
            Get
                Return _expires
            End Get
            Set(ByVal value As String)
                _expires = value
            End Set
        End Property
        ''' <summary>
        ''' Parses the stored string. If it cannot be parsed, the result is 30 days from now: its
        ''' year is over 2000 and it has not passed, so Revalidate treats the licence as temporary
        ''' and not expired.
        ''' </summary>
        Public ReadOnly Property ExpiresDate() As Date
            Get
                Try
                    Return Date.Parse(Expires)
                Catch ex As Exception
                    Return Now().AddDays(30)
                End Try
            End Get
        End Property
        Public Property ServiceUntil() As String
            Get
                Return _serviceUntil
            End Get
            Set(ByVal value As String)
                _serviceUntil = value
            End Set
        End Property
        ''' <summary>
        ''' Falls back to 30 days from now in the same way as ExpiresDate when ServiceUntil cannot
        ''' be parsed.
        ''' </summary>
        Public ReadOnly Property ServiceUntilDate() As Date
            Get
                Try
                    Return Date.Parse(ServiceUntil)
                Catch ex As Exception
                    Return Now().AddDays(30)
                End Try
            End Get
        End Property
        Public Property MaxPortals() As Integer
            Get
                Return _maxPortals
            End Get
            Set(ByVal value As Integer)
                _maxPortals = value
            End Set
        End Property
        Public Property Signature() As String
            Get
                Return _signature
            End Get
            Set(ByVal value As String)
                _signature = value
            End Set
        End Property
        Public ReadOnly Property IsValid() As Boolean
            Get
                Return _isValid
            End Get
        End Property
        Public ReadOnly Property Expired() As Boolean
            Get
                Return _expired
            End Get
        End Property
        Public ReadOnly Property PortalsExceeded() As Boolean
            Get
                Return _portalsExceeded
            End Get
        End Property
        Public ReadOnly Property TemporaryLicense() As Boolean
            Get
                Return _temporaryLicense
            End Get
        End Property
        Public ReadOnly Property ServiceExceeded() As Boolean
            Get
                Return _serviceExceeded
            End Get
        End Property
        ''' <summary>
        ''' The DNN host GUID and this module's installation key, joined by "-", form the
        ''' installation-specific part of Key.
        ''' </summary>
        Public ReadOnly Property InstallationIdentification() As String
            Get
                Return Convert.ToString(Globals.GetDotNetNukeHostSetting("GUID")) & "-" & Welnovel.DNN.Modules.DMX.Common.Settings.Configuration.GetConfiguration.InstallationKey
            End Get
        End Property
        Public ReadOnly Property StatusMessage() As String
            Get
                Return _statusMessage
            End Get
        End Property
        Public ReadOnly Property MetabasePath() As String
            Get
                Return _metaBasePath
            End Get
        End Property

        Public ReadOnly Property IsLocalHost As Boolean
            Get
                Return _isLocalHost
            End Get
        End Property
        ''' <summary>
        ''' This is an exact, case-sensitive match on the invoice, the same test that Status uses.
        ''' </summary>
        Public ReadOnly Property IsTrialLicense() As Boolean
            Get
                Return _invoice = "TRIAL"
            End Get
        End Property

        Public ReadOnly Property Activated() As Boolean
            Get
                Return _activated
            End Get
        End Property

#End Region
    End Class

    Public Class LicenseController

#Region "Public Thread Safe Interface"
        Public Shared Function GetCurrentLicense() As License
            Return License.GetLicense()
        End Function


        ''' <summary>
        ''' Throws a plain Exception carrying the licence's status message. Both calls get the same
        ''' cached instance.
        ''' </summary>
        Public Shared Sub CheckLicense()
            If Not GetCurrentLicense().IsValid Then
                Throw New Exception(GetCurrentLicense.StatusMessage)
            End If
        End Sub

        ''' <summary>
        ''' Produces yyyy-MM-dd with month and day padded to two digits, for example 2026-03-01
        ''' gives "2026-03-01".
        ''' </summary>
        Public Shared Function DateToString(xDate As Date) As String
            Return xDate.Year.ToString & "-" & xDate.Month.ToString("00") & "-" & xDate.Day.ToString("00")
        End Function

        ''' <summary>
        ''' Reads fixed positions, characters 1 to 4, 6 to 7 and 9 to 10, so "2026-03-01" gives
        ''' DateSerial(2026, 3, 1). Any other layout fails in Integer.Parse.
        ''' </summary>
        Public Shared Function DateParse(xDate As String) As Date
            Dim pDate As Date = Nothing
            Return DateSerial(Integer.Parse(Left(xDate, 4)), Integer.Parse(Mid(xDate, 6, 2)), Integer.Parse(Mid(xDate, 9, 2)))
        End Function
        ''' <summary>
        ''' A key that does not start with "[" is copied to the report and nothing on the licence
        ''' changes. Fields are set on lic one by one, so fields set before a failing step stay
        ''' changed. Each failure replaces the report built so far with a single error line.
        ''' </summary>
        Public Shared Sub ParseKeyIntoLicense(ByRef lic As License, ByRef report As String, ByVal ActKey As String)
            report = ""
            If Not ActKey.StartsWith("[") Then
                report = ActKey
                Exit Sub
            End If
            ActKey = ActKey.Replace("[", "")
            ' Removing "[" and splitting on "]" turns "[a][b][c][d]" into a, b, c, d and a
            ' trailing empty entry. A short key such as "[a]" gives "a" and "", so ServiceUntil
            ' becomes empty and the MaxPortals parse fails.
            Dim RegValues() As String = ActKey.Split("]"c)
            Try
                lic.Expires = (RegValues(0))
            Catch ex As Exception
                report = "Expiry date could not be parsed"
                Exit Sub
            End Try
            report &= "Expires: " & lic.ExpiresDate.ToString("D") & vbCrLf

            Try
                lic.ServiceUntil = (RegValues(1))
            Catch ex As Exception
                report = "Service date could not be parsed"
                Exit Sub
            End Try
            report &= "Service Until: " & lic.ServiceUntilDate.ToString("D") & vbCrLf
            Try
                lic.MaxPortals = Integer.Parse(RegValues(2))
            Catch ex As Exception
                report = "Portals could not be parsed"
                Exit Sub
            End Try
            report &= "Max Portals: " & lic.MaxPortals.ToString & vbCrLf
            Try
                lic.Signature = RegValues(3)
            Catch ex As Exception
                report = "Could not find singature"
                Exit Sub
            End Try
            report &= "Activation Key: " & lic.Signature & vbCrLf
            ' The new values must be revalidated before saving, because IsValid still holds the
            ' result for the old values.
            lic.Revalidate()
            If lic.IsValid Then
                report &= "Activation key checks out" & vbCrLf
                Try
                    ' Settings are saved and the cache refreshed only when the key validates. A
                    ' save error is added to the report instead of being thrown.
                    lic.UpdateSettings()
                    report &= "License saved to disk" & vbCrLf
                Catch ex As Exception
                    report &= String.Format(DotNetNuke.Services.Localization.Localization.GetString("LicenseSave.Error", "DesktopModules/Welnovel/DMX/Admin/App_LocalResources/License"), ex.Message, ex.StackTrace)
                End Try
            Else
                report &= "Activation key fails to checks out" & vbCrLf
            End If
        End Sub
#End Region
    End Class

End Namespace
