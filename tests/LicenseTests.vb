Imports Microsoft.Win32
Imports AlviRio.XProtocol

Public Class LicenseTests
    ''' <summary>
    ''' Each call gets a new iCode, so trial state stored by one test can't reach another.
    ''' </summary>
    Private Shared Function NewLicense(Optional mode As License.TrialMode = License.TrialMode.RegistryRead, Optional limit As Integer = 30, Optional acad As Object = Nothing) As License
        Return New License(New LicenseOptions With {.iCode = NewCode("LT"), .ProductName = "Licence Test", .ProductVersion = New Version(1, 2),
                                                    .TrialMode = mode, .TrialLimit = limit, .AcadAppCOM = acad})
    End Function

    <Fact>
    Sub LicenceCheck_RefusesWrongAndEmptyKeys_AndLicensesAFreeApp()
        Dim lic = NewLicense()
        ' An empty result means not licensed; a licensed check returns const_Licensed, as the free
        ' licence shows.
        Assert.Equal("", lic.Licensed(False, False, False))
        lic.ActivationKey = "not a key"
        Assert.Equal("", lic.Licensed(False, False, False))
        Assert.Equal("", lic.LicenseExtendedTo("not a key"))
        ' With no iCode the licence is free and passes without any key.
        Dim free As New License(New LicenseOptions With {.ProductName = "Free Test"})
        Assert.Equal(MyPasswords.const_Licensed, free.Licensed(False, False, False))
    End Sub

    <Fact>
    Sub DayTrial_CountsFromTheFirstUse_AndExpiresAfterTheLimit()
        Dim lic = NewLicense()
        Dim daysLeft As Integer, elapsed As Boolean
        ' The first check starts the trial: the whole 30 days are left and none has elapsed.
        Assert.Equal(MyPasswords.const_Licensed, lic.TrialOK(daysLeft, elapsed))
        Assert.Equal(30, daysLeft)
        Assert.False(elapsed)

        Dim reg As New LicenseRegKey(lic)
        ' TrialStart is stored as the string of DateTime.ToBinary; backdating it 10 days leaves 30
        ' − 10 = 20.
        reg.SetValue("TrialStart", Now.AddDays(-10).ToBinary.ToString)
        Assert.Equal(MyPasswords.const_Licensed, lic.TrialOK(daysLeft, elapsed))
        Assert.Equal(20, daysLeft)
        Assert.True(elapsed)

        ' 31 days back gives 30 − 31 = −1, so the trial is refused.
        reg.SetValue("TrialStart", Now.AddDays(-31).ToBinary.ToString)
        Assert.Equal("", lic.TrialOK(daysLeft, elapsed))
        Assert.True(daysLeft < 0)
    End Sub

    <Fact>
    Sub DrawingSizeTrial_HoldsWhileModelSpaceIsUnderTheLimit()
        Dim acad As New AutoCAD.AcadApplication
        Dim lic = NewLicense(License.TrialMode.ModelSpaceCount, 3, acad)
        ' Two objects stay under the limit of 3; the third reaches it and the trial stops.
        acad.ActiveDocument.ModelSpace.AddPoint({0, 0, 0})
        acad.ActiveDocument.ModelSpace.AddPoint({1, 0, 0})
        Assert.Equal(MyPasswords.const_Licensed, lic.TrialOK(0, False))
        acad.ActiveDocument.ModelSpace.AddPoint({2, 0, 0})
        Assert.Equal("", lic.TrialOK(0, False))
    End Sub

    <Fact>
    Sub ActivationDialog_RefusesATypedKey()
        Dim lic = NewLicense()
        Dim desc = "", device = "", status = ""
        ' The dialog opens with the typed key filled in; clicking OK checks it.
        WithDialogs(Sub() lic.EnterActivationKey("typed key", 0),
                    Sub(f)
                        Dim dlg = CType(f, frmActivate)
                        device = dlg.txComNumber.Text
                        dlg.cmdOK.PerformClick()
                        desc = dlg.lbDesc.Text
                        status = dlg.lbStatus.Text
                    End Sub)
        Assert.Equal("Invalid Activation Key.", desc)
        Assert.Equal("Trial - 30 days left", status)
        Assert.Equal(MyPasswords.ComputerID(), device)
        ' A refused key is still kept, both in memory and in storage, which a new License over the
        ' same options reads back.
        Assert.Equal("typed key", lic.mActivationKey)
        Assert.Equal("typed key", New License(lic.mOptions).ActivationKey)
    End Sub

    <Fact>
    Sub ActivationDialog_ShowsTheTrialLimitsAndTheExpiredTrial()
        Dim lic = NewLicense(limit:=14)
        Dim texts As New List(Of String)
        Dim read = Sub(f As Form)
                       Dim dlg = CType(f, frmActivate)
                       texts.Add(dlg.lbMessage30days.Text & "|" & dlg.lbMessage1.Text & "|" & dlg.lbStatus.Text & "|" & dlg.lbMessage2.Text)
                   End Sub
        WithDialogs(Sub() lic.EnterActivationKey("", 0), read)
        ' 15 days back is past the 14-day limit, so the second dialog shows the expired trial.
        Call New LicenseRegKey(lic).SetValue("TrialStart", Now.AddDays(-15).ToBinary.ToString)
        WithDialogs(Sub() lic.EnterActivationKey("", 0), read)
        WithDialogs(Sub() NewLicense(License.TrialMode.ModelSpaceCount, 250, New AutoCAD.AcadApplication).EnterActivationKey("", 0), read)

        Assert.Contains("expire in 14 days after first usage", texts(0))
        Assert.Contains("Trial - 14 days left", texts(0))
        Assert.Contains("info@alvirio.com", texts(0))
        Assert.Contains("Your trial license is expired|", texts(1))
        Assert.Contains("Trial - Expired", texts(1))
        Assert.Contains("less than 250 objects", texts(2))
        Assert.Contains("|Trial License|", texts(2))
    End Sub

    <Fact>
    Sub RegistryKey_IsNamedByCodeVersionAndDrive_AndKeepsValuesInBothHives()
        Dim code = NewCode("RK")
        Dim lic As New License(New LicenseOptions With {.iCode = code, .iCode_Version = 3, .ProductName = "Registry Test"})
        Dim reg As New LicenseRegKey(lic)
        ' The key name is "{code-version-serial}", the serial in hex; Mono keeps names in lower
        ' case, hence the case-insensitive check.
        Assert.EndsWith("\{" & code & "-3-" & Hex(DriveSerialNumber("")) & "}", reg.regkey_cu.Name, StringComparison.OrdinalIgnoreCase)
        Assert.True(lic.AdminElevated)
        reg.SetValue("Probe", "value 1")
        Assert.Equal("value 1", reg.GetValue("Probe", True))
        Assert.Equal("value 1", reg.GetValue("Probe", False))
        ' A missing value gives Nothing rather than an error.
        Assert.Null(reg.GetValue("Missing", True))

        lic.ActivationKey = "stored key"
        Assert.True(lic.ForAllUser)
        Assert.Equal("stored key", New License(lic.mOptions).mActivationKey)
        ' A free licence has no registry key at all.
        Assert.Null(New LicenseRegKey(New License(New LicenseOptions With {.ProductName = "Free"})).regkey)
    End Sub

    <Fact>
    Sub DeviceCode_IsTheMachineNameAndTheSystemDriveSerial()
        Dim id = MyPasswords.ComputerID()
        ' The machine name in upper case, a dash, then the drive serial in decimal; the second
        ' call must give the same text.
        Assert.Equal(Environment.MachineName.ToUpper & "-" & DriveSerialNumber("").ToString, id)
        Assert.Equal(id, MyPasswords.ComputerID())
        ' The old single-licence id keeps the first 7 hex digits of the same serial.
        Assert.Equal(Left(Hex(DriveSerialNumber("")), 7), MyPasswords.ComputerID_SingleLicense_Old())
    End Sub

    <Fact>
    Sub MatchTexts_ScoresSharedRunsSymmetrically()
        Assert.Equal(100, MatchTexts("Batch Attribute Editor", "Batch Attribute Editor", False))
        Assert.Equal(100, MatchTexts("BATCH attribute", "batch ATTRIBUTE", False))
        ' Passing True makes case count, so the mixed-case pair falls below 100.
        Assert.True(MatchTexts("BATCH attribute", "batch ATTRIBUTE", True) < 100)
        Assert.Equal(MatchTexts("Block Counter", "Block Counter Pro", False), MatchTexts("Block Counter Pro", "Block Counter", False))
        Assert.InRange(MatchTexts("Block Counter", "Block Counter Pro", False), 75, 77)
        Assert.Equal(0, MatchTexts("abc", "xyz", False))
        ' Nothing scores 0 instead of throwing.
        Assert.Equal(0, MatchTexts(Nothing, "xyz", False))
        ' With the fourth argument, "FENROTOR Layers" scores 100 against "Layers" in both case
        ' modes.
        Assert.Equal(100, MatchTexts("FENROTOR Layers", "Layers", False, "FENROTOR "))
        Assert.Equal(100, MatchTexts("FENROTOR Layers", "Layers", True, "FENROTOR "))
        ' A short partial match does not stop a later run in the window from being found.
        Assert.InRange(MatchTexts("abxabcd", "abyabcd", True), 57, 58)
    End Sub

    <Fact>
    Sub XMessage_RoundTripsAndFramesMessagesSplitOverReads()
        Dim bytes = XMessage.Encrypt("request text").ToByteArray()
        Dim received As New List(Of Byte)(bytes.Take(10))
        ' Ten bytes are not a whole message; framing waits for more reads.
        Assert.False(XMessage.IsMessageComplete(received))
        received.AddRange(bytes.Skip(10))
        Assert.True(XMessage.IsMessageComplete(received))
        Dim reply As New KeyValuePair(Of Integer, String)
        Assert.Equal("request text", XMessage.FromByteArray(received.ToArray).Decrypt(reply))

        ' The reply is encrypted with the key the request carried, and only its sender reads it.
        Dim answer = XMessage.Encrypt("answer", reply).ToByteArray()
        Dim two = answer.Concat(XMessage.Encrypt("next").ToByteArray()).ToList()
        Dim first As New List(Of Byte), rest As New List(Of Byte)
        ' Two messages in one buffer split into the first and the rest.
        Assert.True(XMessage.IsMessageComplete(two, first, rest))
        Assert.Equal("answer", XMessage.FromByteArray(first.ToArray).Decrypt())
        Assert.True(XMessage.IsMessageComplete(rest))
        Assert.Equal("next", XMessage.FromByteArray(rest.ToArray).Decrypt())
        ' A second read of the same reply gives Nothing.
        Assert.Null(XMessage.FromByteArray(answer).Decrypt())
    End Sub

    <Fact>
    Sub Crypto_RoundTripsAndRefusesTheWrongKey()
        Assert.Equal("text ü", BrettCrypto.Decrypt(BrettCrypto.Encrypt("text ü", "k1"), "k1"))
        ' Encrypting the same text twice gives different output, so ciphertexts can't be compared
        ' directly.
        Assert.NotEqual(BrettCrypto.Encrypt("text", "k1"), BrettCrypto.Encrypt("text", "k1"))
        ' Decrypting with the wrong key throws instead of returning garbage.
        Assert.ThrowsAny(Of Exception)(Function() BrettCrypto.Decrypt0(BrettCrypto.Encrypt0(String.Join("", Enumerable.Repeat("text", 9)), "k1"), "k2"))
        ' CRLF and "|" come back unchanged, as the apps list format relies on them.
        Assert.Equal("a|1" & vbCrLf & "b|2", CynotiaCrypto.Decrypt(CynotiaCrypto.Encrypt("a|1" & vbCrLf & "b|2", "k"), "k"))
    End Sub
End Class
