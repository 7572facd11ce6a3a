Namespace AlviRio
''' <summary>What the plug-in tells about one of its licences.</summary>
Friend Class LicenseOptions
    Public iCode As String
    Public iCode_Version As Integer
    Public ProductName As String
    Public ProductVersion As New Version
    Public AssocLicenseManagerApp As New List(Of LicenseManagerApp)
    Public AssocBundle As AppBundle
    Public NoNetworkLicense As Boolean
    Public AlternativeMessage1 As String
    Public AlternativeMessage2 As String
    Public AlternativeMessage3 As String
    Public TrialMode As License.TrialMode
    Public TrialLimit As Integer
    ''' <summary>The host's application object, late bound.</summary>
    Public AcadAppCOM As Object
    Public AppPath As String

    ReadOnly Property Free As Boolean
        Get
            Return iCode = ""
        End Get
    End Property

    ''' <summary>"P1.3" for version 3, "P1" for none.</summary>
    ReadOnly Property iCodeAndVersion As String
        Get
            If iCode_Version = 0 Then Return iCode
            Return iCode & "." & iCode_Version.ToString
        End Get
    End Property

    ''' <summary>"P1-3-" for version 3, "P1" for none.</summary>
    Function iCodeAndVersion_ForRegistryKeyname() As String
        If iCode_Version = 0 Then Return iCode
        Return iCode & "-" & iCode_Version.ToString & "-"
    End Function
End Class
End Namespace
