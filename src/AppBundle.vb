Imports System.IO
Imports System.Net
Imports System.Xml

Namespace AlviRio
Class AppBundle

#Region "Manufacturers collection"
    Private Shared mCollection As List(Of AppBundle)
    Public Shared Sub ClearCollection()
        ' Clearing before replacing empties the old list too, so any caller still holding a
        ' reference from Collection sees it emptied rather than left stale.
        If Not mCollection Is Nothing Then mCollection.Clear()
        mCollection = New List(Of AppBundle)
    End Sub
    Public Shared ReadOnly Property Collection() As List(Of AppBundle)
        Get
            Return mCollection
        End Get
    End Property
#End Region

    ''' <summary>
    ''' Series number used to filter bundles by their SeriesMin/SeriesMax range in checkCompatible;
    ''' while it stays 0, every bundle that passes the OS and platform checks is accepted, whatever
    ''' its series.
    ''' </summary>
    Public Shared AcadVer As Double

#Region "Initialization"
    Private Shared mCompanyWildCard As String

    ''' <summary>
    ''' Rebuilds the shared list from scratch, registers it under the current
    ''' MyPasswords.const_Password key, then scans each Autodesk\ApplicationPlugins folder under the
    ''' roaming, common and both Program Files roots.
    ''' </summary>
    Public Shared Sub InitAll(Optional companywildcard As String = "")
        ClearCollection()
        '
        ' Every basic save place on machine
        ' We check every save place. If other save systems are used by your application, add there
        ' same code as here


        mCollections(MyPasswords.const_Password) = mCollection
        ' These four roots are the places an ApplicationPlugins folder is looked for; roots
        ' without one are simply skipped.
        Dim basicdir As String = System.Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData)
        Dim commondir = System.Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData)
        Dim pfx86 = mProgramFilePath()
        Dim pf64 = mProgramFilePath(True)


        '[basicdata]\Roaming\Autodesk
        ' [basicdata]\LocalLow\Autodesk

        Dim dirs() As String = {basicdir, commondir, pfx86, pf64}
        ' Each existing plugin folder appends to the same mCollection, so bundles from all roots
        ' end up in one list.
        For Each dir As String In dirs
            '[basicdata]\Roaming\Autodesk\ApplicationPlugins

            Dim acaddir As String = System.IO.Path.Combine(dir, "Autodesk", "ApplicationPlugins")
            If Directory.Exists(acaddir) Then
                InitFolder(acaddir, companywildcard)
            End If
        Next

    End Sub

    ''' <summary>
    ''' Returns the native Program Files path by default and the 32-bit one when x86 is True. A
    ''' 32-bit process gets the "(x86)" folder even for SpecialFolder.ProgramFiles, so the suffix is
    ''' cut, e.g. "C:\Program Files (x86)" becomes "C:\Program Files".
    ''' </summary>
    Private Shared Function mProgramFilePath(Optional x86 As Boolean = False) As String
        Dim pf As String = System.Environment.GetFolderPath(System.Environment.SpecialFolder.ProgramFiles)
        If x86 Then pf = System.Environment.GetFolderPath(System.Environment.SpecialFolder.ProgramFilesX86)
        ' In Like, parentheses are literal characters, so this only tests whether the path ends in
        ' "(x86)".
        If pf Like "*(x86)" Then
            If Not x86 Then
                pf = pf.Substring(0, pf.Length - " (x86)".Length)
            End If
        End If
        Return pf
    End Function

    Public Shared ReadOnly Property CompanyNameWC As String
        Get
            Return mCompanyWildCard
        End Get
    End Property


    ''' <summary>
    ''' Adds every *.bundle subfolder of the given folder that yields at least one loadable module.
    ''' The wildcard is stored lowercased in shared state before any bundle is constructed, because
    ''' ParsePackageContents reads it while parsing.
    ''' </summary>
    Public Shared Sub InitFolder(apppluginsfolderpath As String, Optional companywildcard As String = "")
        mCompanyWildCard = companywildcard.ToLower()

        ' 1.0.1 - if the directory is empty then GetDirectories crashes the application
        ' -so just for each if fto instead
        If mCollection Is Nothing Then
            mCollection = New List(Of AppBundle)
            mCollections.Add(MyPasswords.const_Password, mCollection)
        End If
        Dim dirlist As New List(Of String)
        ' Any failure listing subfolders, such as a missing or inaccessible path, is swallowed and
        ' leaves dirlist empty, so nothing is added.
        Try
            dirlist.AddRange(Directory.GetDirectories(apppluginsfolderpath, "*.bundle", SearchOption.TopDirectoryOnly))
        Catch
        End Try
        For Each d In dirlist
            Dim ab As New AppBundle(d)
            'bundles with no relevant files to load are skipped
            If ab.AppFiles Is Nothing Then
                Continue For
            End If
            mCollection.Add(ab)
        Next
    End Sub
#End Region


#Region "AppBundle instances"
    ' this should be moved to lma in future
    Private Shared mCollections As New Dictionary(Of String, List(Of AppBundle))
    Public Property ProductCode As String
    Public Property UpgradeCode As String
    Public Property AppName As String
    Public Property AppVersion As String
    Public Property AppStoreWebPage As String

    ''' <summary>
    ''' Holds LicenseManagerApp.UpdateStatus values: reset to None by ClearAppStoreInfo and set by
    ''' GetUpdateInfo/ParseRespond.
    ''' </summary>
    Public Property Status As Byte       '0. setup? probably never shows. 1. no version nor updates 2. current version 3. update available 4. no conection 5. not found
    Public Sub ClearAppStoreInfo()
        AppStoreWebPage = Nothing
        Status = LicenseManagerApp.UpdateStatus.None
    End Sub

    Private mName As String
    ''' <summary>
    ''' Declared without a type, so it returns Object; the value is the folder name, e.g.
    ''' "Tool.bundle".
    ''' </summary>
    Public ReadOnly Property BundleName()
        Get
            Return mName
        End Get
    End Property

    Private mbundlePath As String
    Public ReadOnly Property Path As String
        Get
            Return mbundlePath
        End Get
    End Property

    Private mAppFiles As List(Of String)
    Public ReadOnly Property AppFiles As List(Of String)
        Get
            Return mAppFiles
        End Get
    End Property

    ''' <summary>
    ''' Never throws on bad content: a missing PackageContents.xml or any parse exception simply
    ''' leaves the identity properties and AppFiles as far as they got.
    ''' </summary>
    Public Sub New(bundlefolderpath As String)

        mbundlePath = bundlefolderpath
        mName = System.IO.Path.GetFileName(mbundlePath)
        Dim pf As String = System.IO.Path.Combine(mbundlePath, "PackageContents.xml")
        If System.IO.File.Exists(pf) Then
            Try
                ParsePackageContents(pf)
            Catch ex As Exception

            End Try
        End If

    End Sub

    ''' <summary>
    ''' Streams the manifest once. ApplicationPackage supplies identity, CompanyDetails can abandon
    ''' the whole package through the wildcard, and each Components element is handed to
    ''' ParseComponents, which consumes it up to its end tag.
    ''' </summary>
    Private Sub ParsePackageContents(packagepath As String)
        Dim reader As XmlReader = XmlReader.Create(packagepath)

        Using (reader)
            While (reader.Read())
                If (reader.IsStartElement()) Then
                    If (reader.Name.ToLower() = "applicationpackage") Then
                        AppName = readerGetAttributeInCaseSensitive(reader, "name")
                        ProductCode = readerGetAttributeInCaseSensitive(reader, "productcode")
                        UpgradeCode = readerGetAttributeInCaseSensitive(reader, "upgradecode")
                        AppVersion = readerGetAttributeInCaseSensitive(reader, "appversion")
                    ElseIf (reader.Name.ToLower() = "companydetails") Then
                        ' A CompanyDetails element without a name attribute gives Nothing here,
                        ' and ToLower then throws; the constructor's Try catches it, so the bundle
                        ' keeps no files.
                        Dim n = readerGetAttributeInCaseSensitive(reader, "name").ToLower()
                        ' Both sides are lowercase, so the match ignores case; with the wildcard
                        ' "*tools*", a company named "My Tools Ltd" passes. An empty wildcard
                        ' disables the filter.
                        If (Not mCompanyWildCard = "" AndAlso Not n Like mCompanyWildCard) Then
                            '
                            ' either whole package - all reading and assume that manufacturer is the same
                            ' everywhere  OR skip this - basically the same. This is not programming guide - it's just
                            ' an example. 
                            ' Return = ignore whole package
                            ' Continue for = ignore just this component description
                            Return
                        End If

                    ElseIf (reader.Name.ToLower() = "components") Then
                        ' ParseComponents returns False on both of its exits, so reading goes on
                        ' after each Components element.
                        If ParseComponents(reader) Then Return
                    End If
                End If
            End While
        End Using

    End Sub

    'case sensitive not important
    Public Shared Function readerGetAttributeInCaseSensitive(reader As XmlReader, tag As String) As String
        ' Looks up an attribute by name ignoring case and skipping prefixed attributes; returns
        ' Nothing when the element has no attributes or none match.
        If Not reader.MoveToFirstAttribute() Then
            Return Nothing
        End If
        Dim ret As String = Nothing
        tag = tag.ToLower
        Do
            If reader.Prefix = "" And reader.Name.ToLower() = tag Then
                ret = reader.Value
                Exit Do
            End If
        Loop While reader.MoveToNextAttribute()

        ' Moves back to the element node so the caller's IsStartElement and Read calls continue
        ' from the element, not from inside its attributes.
        reader.MoveToElement()
        Return ret
    End Function

    Private Function ParseComponents(reader As XmlReader) As Boolean
        ' return = check application name and version
        ' returns true if version is needed to be done. So if returns false - then this function 
        ' checks all : bindings and also whether the name and version check is needed.
        Dim versionControlRequired As Boolean = False
        ' The indexer looks the attribute up by exact, case-sensitive name.
        Dim description As String = reader("Description")
        While reader.Read()
            If (reader.IsStartElement()) Then
                Select Case (reader.Name.ToLower())
                    Case ("runtimerequirements")
                        Dim os = readerGetAttributeInCaseSensitive(reader, "OS")
                        Dim seriesmin = readerGetAttributeInCaseSensitive(reader, "SeriesMin")
                        Dim seriesmax = readerGetAttributeInCaseSensitive(reader, "SeriesMax")
                        Dim platform = readerGetAttributeInCaseSensitive(reader, "platform")
                        ' Each RuntimeRequirements element overwrites the flag, so it governs the
                        ' ComponentEntry elements that follow it until the next
                        ' RuntimeRequirements.
                        versionControlRequired = checkCompatible(os, platform, seriesmin, seriesmax)

                    Case ("componententry")
                        If versionControlRequired Then

                            ' A ComponentEntry with no ModuleName yields Nothing, and the Replace
                            ' below then throws, which the constructor's Try swallows.
                            Dim mname = readerGetAttributeInCaseSensitive(reader, "ModuleName")

                            mname = mname.Replace("/", System.IO.Path.DirectorySeparatorChar)
                            ' Relative module paths are joined to the bundle folder. For example,
                            ' "./Contents/App.dll" becomes "\Contents\App.dll" on Windows, then
                            ' loses the dot, giving "<bundle>\Contents\App.dll". Other paths are
                            ' kept as written.
                            If mname.StartsWith(".") Then
                                mname = mname.Substring(1)
                                mname = mbundlePath + mname

                            End If
                            If mAppFiles Is Nothing Then mAppFiles = New List(Of String)
                            mAppFiles.Add(mname)
                        End If

                End Select
            ElseIf (reader.NodeType = XmlNodeType.EndElement) Then
                ' The closing Components tag ends this scan, and the caller's loop resumes reading
                ' right after it.
                If (reader.Name.ToLower() = "components") Then Return False
            End If
        End While
        Return False
    End Function

    ''' <summary>
    ''' OS strings such as "Win64" or "Win32|Win64" are matched by substring against the machine's
    ''' bitness. The platform must be empty or mention AutoCAD. Series values drop their first
    ''' character before Val, so "R19.0" gives 19.0.
    ''' </summary>
    Private Function checkCompatible(os As String, platform As String, seriesmin As String, seriesmax As String) As Boolean
        Dim x64 As Boolean = System.Environment.Is64BitOperatingSystem
        Dim b32Req As Boolean = os Like "*32*"
        Dim b64Req As Boolean = os Like "*64*"

        If (x64 And b64Req) Or ((Not x64) And b32Req) Then
            If platform = "" OrElse platform.ToLower() Like "*autocad*" Then
                Dim minSeries As Double = 0
                Dim maxSeries As Double = Double.MaxValue
                ' In VB a Nothing string equals "", so a missing SeriesMin or SeriesMax leaves the
                ' bound open (0 or Double.MaxValue). Val returns 0 for non-numeric text.
                If seriesmin <> "" Then minSeries = Val(seriesmin.Substring(1))
                If seriesmax <> "" Then maxSeries = Val(seriesmax.Substring(1))
                ' The range is checked only once AcadVer is set; e.g. AcadVer 19.1 with
                ' R19.0..R20.1 passes, but 20.2 fails.
                If AcadVer = 0 Then Return True

                Return AcadVer >= minSeries And AcadVer <= maxSeries

            End If
        End If
        Return False
    End Function


#End Region

#Region "Passwords storage - for full compatibility - one application for company developers must be able to"
    'maintain all the different licenses and company keys easily.


    Friend Shared Sub LicenseMYSwitched()
        ' Makes the list stored for the now-current password key active, or Nothing so the next
        ' InitFolder creates and registers one; the company filter is reset as well.
        If mCollections.ContainsKey(MyPasswords.const_Password) = True Then
            mCollection = mCollections(MyPasswords.const_Password)
        Else
            mCollection = Nothing
        End If
        mCompanyWildCard = ""
    End Sub
#End Region

#Region "ApplicationPlugin advanced"
    Friend Property AssocLicense As AlviRio.License
    Friend Property AssocLicenseManagerApp As AlviRio.LicenseManagerApp
#End Region

#Region "Update"
    'update all apps bundles. To be called when license is proper. 
    'Updating
    Public Shared Sub GetUpdateInfo()
        'make all status to same, to init values
        For Each b In Collection
            ' Every bundle starts at None, so a bundle left out of the request or the response
            ' keeps None unless a connection error overrides it.
            b.ClearAppStoreInfo()
        Next

        ' Builds the request body by string concatenation; each App entry pairs the prefixed
        ' UpgradeCode with the manifest's AppVersion.
        Dim pagedata As Text.StringBuilder = New Text.StringBuilder
        With pagedata
            .Append("<?xml version=""1.0"" encoding=""UTF-8""?>")
            .Append("<Request>")
            .Append("<locale>en_us</locale>")
            .Append("<Apps>")
            For Each q In Collection
                ' A missing UpgradeCode also counts as "" here, so such bundles are not queried.
                If q.UpgradeCode = "" Then Continue For
                .Append("   <App>")
                .Append("   <id>appstore.exchange.autodesk.com:" + q.UpgradeCode + "</id>")
                .Append("   <version>" + q.AppVersion + "</version>")
                .Append("   </App>")
            Next
            .Append("</Apps>")
            .Append("</Request>")
        End With
        ' ContentLength must be the encoded byte count, not the character count, hence encoding
        ' before setting it.
        Dim pagebytes As Byte() = System.Text.UTF8Encoding.UTF8.GetBytes(pagedata.ToString())

        Dim targeturi As New Uri("http://apps.autodesk.com/apps/v1/updates")
        Dim request As HttpWebRequest = TryCast(WebRequest.Create(targeturi), HttpWebRequest)
        With request
            .Method = "POST"
            .ContentType = "application/xml;charset=UTF-8"
            ' Timeout is in milliseconds, so this is 10 seconds.
            .Timeout = 10000
            .ContentLength = pagebytes.Length
        End With

        Dim outstream As Stream = Nothing
        ' A failure sending the body marks every bundle CantConnect, including those never listed
        ' in the request, and ends the update.
        Try
            outstream = request.GetRequestStream()
            outstream.Write(pagebytes, 0, pagebytes.Length)
        Catch ex As Exception
            For Each q In Collection
                q.Status = LicenseManagerApp.UpdateStatus.CantConnect
            Next
            Return
        Finally
            If Not outstream Is Nothing Then outstream.Close()
        End Try

        Dim response As HttpWebResponse = Nothing
        Try

            response = DirectCast(request.GetResponse(), HttpWebResponse)
            Dim sr As New System.IO.StreamReader(response.GetResponseStream)
            Dim data As String = sr.ReadToEnd()
            Dim xmlR As New XmlTextReader(New System.IO.StringReader(data))
            ' With no resolver, DTDs or external entities referenced by the reply are not fetched.
            xmlR.XmlResolver = Nothing
            ParseRespond(xmlR)
        Catch ex As Exception
            For Each q In Collection
                q.Status = LicenseManagerApp.UpdateStatus.CantConnect
            Next
            Return
        Finally
            If Not response Is Nothing Then response.Close()
        End Try
    End Sub
    ''' <summary>
    ''' For each App element, reads its children until the closing App tag. The id child selects the
    ''' matching bundle, so it must come before updatestatus and via for those to apply; children of
    ''' an App whose id matches no bundle are ignored.
    ''' </summary>
    Private Shared Sub ParseRespond(xmlR As XmlTextReader)
        While xmlR.Read
            If xmlR.NodeType = XmlNodeType.Element Then
                If xmlR.Name = "App" Then
                    Dim bundle As AppBundle = Nothing

                    Do
                        xmlR.Read()
                        If xmlR.NodeType = XmlNodeType.Element Then
                            Select Case xmlR.Name.ToLower
                                Case "id" ' appstore.exchange.autodesk.com:{0001b6b7-... }
                                    Try
                                        Dim s = xmlR.ReadString
                                        ' When there is no colon, IndexOf returns -1 and the +1
                                        ' gives 0, so the whole id text is kept.
                                        s = s.Substring(s.IndexOf(":") + 1)
                                        s = s.ToLower
                                        For Each b In Collection
                                            If LCase(b.UpgradeCode) = s Then
                                                bundle = b
                                                Exit For
                                            End If
                                        Next
                                    Catch ex As Exception

                                    End Try

                                Case "version" ' "1.0.0"
                                ' Only the listed phrases set a status; any other text leaves the
                                ' bundle at None.
                                Case "updatestatus" ' "status for version 1.0.0 not found in feed"
                                    If Not bundle Is Nothing Then
                                        Dim s = xmlR.ReadString.ToLower
                                        ' "not found" is tested first, so a message containing it
                                        ' wins over the later phrase checks.
                                        If s Like "*not found*" Then
                                            bundle.Status = LicenseManagerApp.UpdateStatus.NotOnStore
                                        ElseIf s Like "client has current version*" Then
                                            bundle.Status = LicenseManagerApp.UpdateStatus.UpToDate
                                        ElseIf s Like "update available*" Then
                                            bundle.Status = LicenseManagerApp.UpdateStatus.UpdateAvailable
                                        ElseIf s Like "no version nor update*" Then
                                            bundle.Status = LicenseManagerApp.UpdateStatus.Unknown
                                        End If
                                    End If
                                Case "updateavailable" ' "false"
                                Case "updatedate" '"Sun, 08 Sep 2013 15:30:00 GMT"
                                Case "via" '"https://.../apps/detail/{ddfeafa9-dc0f-4a1b-bfc0-2e06f2e65e60}"
                                    If Not bundle Is Nothing Then
                                        ' The store page is kept only for apps known to the store,
                                        ' i.e. up to date or with an update available; this relies
                                        ' on updatestatus arriving before via.
                                        If bundle.Status = LicenseManagerApp.UpdateStatus.UpdateAvailable OrElse bundle.Status = LicenseManagerApp.UpdateStatus.UpToDate Then
                                            bundle.AppStoreWebPage = xmlR.ReadString

                                        End If
                                    End If
                            End Select
                        ElseIf xmlR.NodeType = XmlNodeType.EndElement Then
                            If xmlR.Name = "App" Then Exit Do

                        End If
                    Loop
                End If
            End If
        End While
    End Sub

#End Region

End Class
End Namespace
