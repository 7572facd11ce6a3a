Imports System.IO
Imports System.Xml

Namespace AlviRio
''' <summary>
''' The settings of one License MY, kept as XML in the file at MyPasswords.LicenseConfigPath.
''' </summary>
Friend Class LicenseConfig
    ''' <summary>
    ''' There is one config per License MY object. Each config takes its file path from
    ''' MyPasswords.LicenseConfigPath when it is first asked for.
    ''' </summary>
    Private Shared mConfigs As New Dictionary(Of Object, LicenseConfig)
    Private mPath As String
    Private mRead As Boolean

    Public Config_ServerAddress As String = ""
    Public Config_PortNumber As String = ""
    Public Config_starter_licenses As String = ""
    Public NoNotification1 As Boolean
    Public AllAppsDownloadMinInterval As TimeSpan = TimeSpan.FromMinutes(10)

    ''' <summary>One config for each License MY; Nothing is the current one.</summary>
    Shared Function GetConfig(mLicense_MY As Object) As LicenseConfig
        ' Nothing falls back to the current MyPasswords.mLicense_MY. If that is Nothing too, the
        ' string "Default" is the key, since a Dictionary key can't be Nothing.
        Dim key As Object = mLicense_MY
        If key Is Nothing Then key = MyPasswords.mLicense_MY
        If key Is Nothing Then key = "Default"
        If Not mConfigs.ContainsKey(key) Then
            Dim config As New LicenseConfig
            config.mPath = MyPasswords.LicenseConfigPath
            mConfigs.Add(key, config)
        End If
        ' This runs on every call but reads the file only the first time, unless
        ' pReadSettings(True) is called.
        mConfigs(key).pReadSettings(False)
        Return mConfigs(key)
    End Function

    Sub pReadSettings(force As Boolean)
        If mRead AndAlso Not force Then Exit Sub
        ' The flag is set before the read, so a missing or unreadable file is not tried again and
        ' the defaults stay.
        mRead = True
        If Not File.Exists(mPath) Then Exit Sub
        ' Attributes are read in order, and a failure is swallowed. If one is malformed, those
        ' before it keep their read values and the rest keep their earlier ones. An absent
        ' attribute comes back from GetAttribute as Nothing, not "".
        Try
            Using reader As XmlReader = XmlReader.Create(mPath)
                reader.MoveToContent()
                Config_ServerAddress = reader.GetAttribute("ServerAddress")
                Config_PortNumber = reader.GetAttribute("PortNumber")
                Config_starter_licenses = reader.GetAttribute("StarterLicenses")
                NoNotification1 = CBool(reader.GetAttribute("NoNotification"))
                AllAppsDownloadMinInterval = TimeSpan.Parse(reader.GetAttribute("AllAppsDownloadMinInterval"))
            End Using
        Catch ex As Exception
        End Try
    End Sub

    Sub Config_Save()
        Try
            ' XmlWriter.Create fails when the folder is missing, so the folder is made first.
            Directory.CreateDirectory(Path.GetDirectoryName(mPath))
            Using writer As XmlWriter = XmlWriter.Create(mPath)
                writer.WriteStartElement("LicenseConfig")
                writer.WriteAttributeString("ServerAddress", Config_ServerAddress)
                writer.WriteAttributeString("PortNumber", Config_PortNumber)
                writer.WriteAttributeString("StarterLicenses", Config_starter_licenses)
                ' These round trip with pReadSettings: True is written as "True" for CBool, and 10
                ' minutes as "00:10:00" for TimeSpan.Parse.
                writer.WriteAttributeString("NoNotification", NoNotification1.ToString)
                writer.WriteAttributeString("AllAppsDownloadMinInterval", AllAppsDownloadMinInterval.ToString)
                writer.WriteEndElement()
            End Using
        Catch ex As Exception
            MessageBoxShow("Can't save the license settings: " & ex.Message, Nothing)
        End Try
    End Sub
End Class
End Namespace
