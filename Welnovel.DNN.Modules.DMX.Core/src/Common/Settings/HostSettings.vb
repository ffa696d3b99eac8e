' Loads the module's host-wide settings (debug flag, expiry time, installed version) through the
' DMXSettingsTable base, merges in two values from the DNN HostController, and keeps one shared
' instance in the DNN data cache under a fixed key. GetHostSettings returns the cached instance or
' builds one. Building it reads the stored values, makes sure the host log folder exists, and runs
' the module upgrade when the stored version sorts below the executing assembly's version.
' UpdateSettings writes the three managed keys back and re-caches the instance.
Imports System.Web
Imports System.Web.Caching
Imports DotNetNuke
Imports DotNetNuke.Common.Utilities
Imports System.ComponentModel
Imports System.Data
Imports System.IO


Namespace Common.Settings
''' -----------------------------------------------------------------------------
''' Class	 : HostSettings
''' 
''' -----------------------------------------------------------------------------
''' <summary>
''' The HostSettings class provides a wrapper to the Host Settings, it both
''' gets those settings from the database, and updates them.
''' </summary>
''' <remarks>
''' </remarks>
'''	-----------------------------------------------------------------------------
<Serializable()> Public Class HostSettings
	Inherits DMXSettingsTable

#Region " Members "

	Private _Debug As Boolean
	Private _HostExpires As DateTime
	Private _HostLogPath As String
	Private _InstalledVersion As String
	Private _CrmEnableCompositeFiles As Boolean

#End Region

#Region " Properties "

	Public Property Debug() As Boolean
		Get
			Return _Debug
		End Get
		Set(value As Boolean)
			_Debug = value
		End Set
	End Property

	Public Property HostExpires() As DateTime
		Get
			Return _HostExpires
		End Get
		Set(value As DateTime)
			_HostExpires = value
		End Set
	End Property

	Public Property HostLogPath() As String
		Get
			Return _HostLogPath
		End Get
		Set(value As String)
			_HostLogPath = value
		End Set
	End Property

	Public Property InstalledVersion() As String
		Get
			Return _InstalledVersion
		End Get
		Set(value As String)
			_InstalledVersion = value
		End Set
	End Property

	Public Property CrmEnableCompositeFiles() As Boolean
		Get
			Return _CrmEnableCompositeFiles
		End Get
		Set(value As Boolean)
			_CrmEnableCompositeFiles = value
		End Set
	End Property


#End Region

#Region " Constructors "

	''' <summary>
	''' Deserialization path: after the base restores its state, only defaults are assigned here,
	''' with no store reads, host lookups, folder creation or upgrade check.
	''' </summary>
	Protected Sub New(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext)
		MyBase.New(info, context)

		Debug = False

		HostExpires = Now.AddDays(-1)
		HostLogPath = ""
		InstalledVersion = "01.00.00"
		CrmEnableCompositeFiles = False
	End Sub

	Public Sub New()
		MyBase.New(-1)

		Debug = False

		' Defaults are assigned before the stored values are read.
		HostExpires = Now.AddDays(-1)
		HostLogPath = ""
		InstalledVersion = "01.00.00"
		CrmEnableCompositeFiles = False

		Me.ReadValue("Debug", Debug)
		Me.ReadValue("HostExpires", HostExpires)
		Me.ReadValue("InstalledVersion", InstalledVersion)

		' Read only from the DNN host settings and not listed in ManagedKeys, so UpdateSettings
		' never saves it.
		CrmEnableCompositeFiles = DotNetNuke.Entities.Controllers.HostController.Instance.GetBoolean("CrmEnableCompositeFiles", False)

		' Or makes debug true if either the stored flag or the host DebugMode is true, so a stored
		' False cannot turn off host debug mode.
		Debug = Debug Or DotNetNuke.Entities.Controllers.HostController.Instance.GetBoolean("DebugMode", False)

		' Recomputed on every construction, with a trailing separator; the folder is created when
		' missing.
		HostLogPath = Common.Paths.HostLogMapPath & IO.Path.DirectorySeparatorChar
		If Not IO.Directory.Exists(HostLogPath) Then
			IO.Directory.CreateDirectory(HostLogPath)
		End If

		' This is a string comparison, so it orders correctly only for equal-width, zero-padded
		' strings, e.g. "01.00.00" sorts below "01.02.00". Upgrade gets the old version before it
		' is overwritten, and saving the new one stops the upgrade from repeating on the next
		' load.
		If InstalledVersion < ToVersionString(System.Reflection.Assembly.GetExecutingAssembly.GetName.Version) Then
			Framework.ModuleController.Upgrade(InstalledVersion)
			InstalledVersion = ToVersionString(System.Reflection.Assembly.GetExecutingAssembly.GetName.Version)
			UpdateSettings()
		End If
	End Sub

#End Region

#Region " Methods "

	''' <summary>
	''' Registers TConcrete only when no TAbstract component exists yet; a null or empty name
	''' registers it unnamed.
	''' </summary>
	Private Shared Sub RegisterIfNotAlreadyRegistered(Of TAbstract As Class, TConcrete As {New, Class})(ByVal name As String)
		If DotNetNuke.ComponentModel.ComponentFactory.GetComponent(Of TAbstract)() Is Nothing Then
			If String.IsNullOrEmpty(name) Then
				DotNetNuke.ComponentModel.ComponentFactory.RegisterComponentInstance(Of TAbstract)(New TConcrete())
			Else
				DotNetNuke.ComponentModel.ComponentFactory.RegisterComponentInstance(Of TAbstract)(name, New TConcrete())
			End If
		End If
	End Sub

	Public Shared Function CacheKey() As String

		Return "DMXHostSettings"

	End Function

	Public Shared Function GetHostSettings() As HostSettings

		' Nothing means the entry was never set or has been evicted.
		Dim settings As HostSettings = CType(DataCache.GetCache(HostSettings.CacheKey), HostSettings)

		If (settings Is Nothing) Then
			'Call the HostSettings constructor directly (this will therefore
			'retrieve all settings directly from the database)

			settings = New HostSettings
			' Callers share this cached instance, so property changes made on it are visible to
			' all of them until it is evicted.
			DataCache.SetCache(CacheKey, settings)
		End If
		Return settings
	End Function

	Public Overrides ReadOnly Property SettingPrefix() As String
		Get
			Return ""
		End Get
	End Property

	''' <summary>
	''' Only these three keys are persisted; the other properties are rebuilt on each construction.
	''' </summary>
	Public Overrides ReadOnly Property ManagedKeys() As String()
		Get
			Return New String() {"Debug", "HostExpires", "InstalledVersion"}
		End Get
	End Property

	''' -----------------------------------------------------------------------------
	''' <summary>
	''' Update Host Settings
	''' </summary>
	''' <remarks>
	''' </remarks>
	''' -----------------------------------------------------------------------------
	Public Overrides Sub UpdateSettings()
		SetSetting("Debug", Debug.ToString)
		' The "u" universal sortable pattern keeps the stored text culture-independent.
		SetSetting("HostExpires", HostExpires.ToString("u"))
		SetSetting("InstalledVersion", InstalledVersion)
		SaveSettings()

		' Re-caching keeps GetHostSettings returning this updated instance.
		DataCache.SetCache(CacheKey, _
		 Me)
	End Sub

#End Region

End Class
End Namespace
