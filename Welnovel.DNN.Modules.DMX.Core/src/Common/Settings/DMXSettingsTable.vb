Imports System.Runtime.Serialization
Imports System.Xml
Imports Welnovel.DNN.Modules.DMX.Data

Namespace Common.Settings

    ''' <summary>
    ''' Base of the settings classes kept in the module's settings table. The table holds the stored
    ''' values of one portal (-1 for the host) under their full names, SettingPrefix plus key, but only
    ''' for the keys the subclass manages. Subclasses read them with ReadValue, write them with
    ''' SetSetting and persist them with SaveSettings.
    ''' </summary>
    <Serializable()>
    Public MustInherit Class DMXSettingsTable
        Inherits Hashtable

        Private _portalId As Integer = -1

        Public MustOverride ReadOnly Property SettingPrefix() As String
        Public MustOverride ReadOnly Property ManagedKeys() As String()
        Public MustOverride Sub UpdateSettings()

        Protected Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
            MyBase.New(info, context)
        End Sub

        Public Sub New(ByVal PortalId As Integer)
            MyBase.New(StringComparer.OrdinalIgnoreCase)
            _portalId = PortalId
            Dim completeKeys As New List(Of String)
            For Each key As String In ManagedKeys
                completeKeys.Add((SettingPrefix & key).ToLowerInvariant)
            Next
            Using dr As IDataReader = DataProvider.Instance().GetSettings(PortalId)
                While dr.Read
                    Dim key As String = Convert.ToString(dr("SettingName"))
                    If completeKeys.Contains(key.ToLowerInvariant) Then
                        MyBase.Item(key) = If(IsDBNull(dr("SettingValue")), Nothing, Convert.ToString(dr("SettingValue")))
                    End If
                End While
            End Using
        End Sub

        Public ReadOnly Property PortalId() As Integer
            Get
                Return _portalId
            End Get
        End Property

        Default Public Overloads Property Item(ByVal key As String) As String
            Get
                Return CStr(MyBase.Item(key))
            End Get
            Set(ByVal value As String)
                MyBase.Item(key) = value
            End Set
        End Property

        ''' <summary>Stores the value under SettingPrefix plus settingName; SaveSettings persists it.</summary>
        Public Sub SetSetting(ByVal settingName As String, ByVal settingValue As String)
            MyBase.Item(SettingPrefix & settingName) = settingValue
        End Sub

        Public Sub GetSetting(ByVal settingName As String, ByRef variable As String)
            Me.ReadValue(SettingPrefix & settingName, variable)
        End Sub

        Public Sub GetSetting(ByVal settingName As String, ByRef variable As Integer)
            Me.ReadValue(SettingPrefix & settingName, variable)
        End Sub

        ''' <summary>Writes every value the table holds to the settings store of PortalId.</summary>
        Public Sub SaveSettings()
            For Each key As String In Keys
                DataProvider.Instance().SetSetting(_portalId, key, Item(key))
            Next
        End Sub

        Public Sub WriteXml(ByVal writer As XmlWriter)
            writer.WriteStartElement(Me.GetType.Name)
            For Each key As String In Keys
                writer.WriteElementString(key, Item(key))
            Next
            writer.WriteEndElement()
        End Sub

    End Class

End Namespace
