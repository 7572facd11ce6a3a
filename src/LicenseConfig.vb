Imports System.IO
Imports System.Xml.Linq

Namespace AlviRio
''' <summary>
''' The settings of one License MY, kept as XML in the file at MyPasswords.LicenseConfigPath.
''' </summary>
Friend Class LicenseConfig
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
        Dim key As Object = If(mLicense_MY, If(MyPasswords.mLicense_MY, "Default"))
        If Not mConfigs.ContainsKey(key) Then
            mConfigs.Add(key, New LicenseConfig With {.mPath = MyPasswords.LicenseConfigPath})
        End If
        mConfigs(key).pReadSettings(False)
        Return mConfigs(key)
    End Function

    Sub pReadSettings(force As Boolean)
        If mRead AndAlso Not force Then Exit Sub
        mRead = True
        If Not File.Exists(mPath) Then Exit Sub
        Try
            Dim x = XElement.Load(mPath)
            Config_ServerAddress = x.@ServerAddress
            Config_PortNumber = x.@PortNumber
            Config_starter_licenses = x.@StarterLicenses
            NoNotification1 = CBool(x.@NoNotification)
            AllAppsDownloadMinInterval = TimeSpan.Parse(x.@AllAppsDownloadMinInterval)
        Catch ex As Exception
        End Try
    End Sub

    Sub Config_Save()
        Try
            Directory.CreateDirectory(Path.GetDirectoryName(mPath))
            Dim x = <LicenseConfig ServerAddress=<%= Config_ServerAddress %> PortNumber=<%= Config_PortNumber %>
                        StarterLicenses=<%= Config_starter_licenses %> NoNotification=<%= NoNotification1.ToString %>
                        AllAppsDownloadMinInterval=<%= AllAppsDownloadMinInterval.ToString %>/>
            x.Save(mPath)
        Catch ex As Exception
            MessageBoxShow("Can't save the license settings: " & ex.Message, Nothing)
        End Try
    End Sub
End Class
End Namespace
