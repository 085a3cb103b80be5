Imports System.IO
Imports System.Reflection
Imports Sellator.SellatorBase

''' <summary>
''' The program's core (settings, moulds, users, language, logs, zone rules) started in a private app
''' folder with a temporary USB stick folder. Run only inside the sandbox (see TestApp).
''' </summary>
Public Class CoreTests

    ' ---------- full start ----------

    <Fact>
    Public Sub Start_EmptyFolder_CreatesTreeAndDefaultIni_BrokenIniRestoredFromBackup()
        ' Each Start below loads the same app folder afresh, so the asserts after it check what an
        ' earlier start or save left on disk, not what is held in memory.
        Dim app = NewAppFolder()
        Dim b = Start(app)
        ' A start on an empty folder builds each of these subfolders; the loop passes the folder
        ' name as the failure message so a missing one is named.
        For Each d In {"Tools", "System/Backup", "System/Flags", "System/Help", "System/Diagnostic"}
            Assert.True(Directory.Exists(Path.Combine(app.FullName, d)), d)
        Next
        Dim ini = Path.Combine(app.FullName, "System", "FitronTP.ini")
        Assert.True(File.Exists(ini))
        ' With no ini at all the defaults apply: serial "None", 8 device zones, the plain user
        ' level and nobody logged on.
        Assert.Equal("None", b.SystemSettings.SerialNumber)
        Assert.Equal(8, b.SystemSettings.DeviceZoneCount)
        Assert.Equal(eUserLevel.ulUser, b.UserLevel)
        Assert.False(b.IsUserLoggedOn)

        ' The voltage of 400 is the value the later restore must bring back, so this save has to
        ' happen before the ini is broken.
        b.SystemSettings.MainsVoltage = 400
        b.SystemSettings.Save()
        Assert.Equal(eLoadIniStatus.Ok, Start(app).SystemSettings.LoadIniStatus)

        ' The XML is cut off inside an attribute, so the next start cannot parse it; it reports
        ' Backup_Restored and holds the 400 from the last save.
        File.WriteAllText(ini, "<fitronTP><SystemSettings MainsVoltage=")
        b = Start(app)
        Assert.Equal(eLoadIniStatus.Backup_Restored, b.SystemSettings.LoadIniStatus)
        Assert.Equal(400, b.SystemSettings.MainsVoltage)

        ' a broken ini without any backup ends the start with its message
        Dim bare = NewAppFolder()
        ' This folder never had a save, so there is nothing to restore and Start throws a plain
        ' Exception whose message is compared exactly.
        File.WriteAllText(Path.Combine(bare.FullName, "System", "FitronTP.ini"), "<fitronTP><SystemSettings MainsVoltage=")
        Assert.Equal("No fitron.ini found.", Assert.Throws(Of Exception)(Function() Start(bare)).Message)
    End Sub

    ''' <summary>
    ''' A version 1 Parameter.XML in System is read at start, its values end up in the new ini and
    ''' the file itself is gone afterwards.
    ''' </summary>
    <Fact>
    Public Sub Start_ImportsV1SettingsFromParameterXml()
        Dim app = NewAppFolder()
        Dim v1 = Path.Combine(app.FullName, "System", "Parameter.XML")
        ' How the values arrive: ZonenAnzahl 12 gives DeviceZoneCount and 12 zone connectors,
        ' Sprache gives LanguageNo, Einheit 1 gives Fahrenheit, Netzfrequenz 60 gives Hz60 and
        ' Alarmkontakt 1 sets AlarmContactInverse.
        File.WriteAllText(v1, "<Parameter><ZonenAnzahl>12</ZonenAnzahl><Sprache>3</Sprache><Netzspannung>400</Netzspannung>" &
                          "<Netzfrequenz>60</Netzfrequenz><Einheit>1</Einheit><SN>V1-4711</SN><Alarmkontakt>1</Alarmkontakt></Parameter>")
        Dim b = Start(app)
        ' The first start removes the old file, so a later start cannot import it a second time.
        Assert.False(File.Exists(v1))
        Assert.Equal(12, b.ZoneConnectors.Count)
        ' This second start can only read the values from the ini the import wrote, since
        ' Parameter.XML no longer exists.
        With Start(app).SystemSettings
            Assert.Equal(12, .DeviceZoneCount)
            Assert.Equal(3, .LanguageNo)
            Assert.Equal(400, .MainsVoltage)
            Assert.Equal(eMainFrequency.Hz60, .MainsFrequency)
            Assert.Equal(eTempUnit.tuFahrenheit, .TempUnit)
            Assert.Equal("V1-4711", .SerialNumber)
            Assert.True(.AlarmContactInverse)
        End With
    End Sub

    ' ---------- moulds ----------

    <Fact>
    Public Sub Moulds_NewSaveLoadSaveAsRFIDListAndDelete()
        ' A fresh start holds the default mould VARIO with 8 zones and 10 groups.
        Dim b = StartNew()
        Dim tools = b.Tools
        Assert.Equal("VARIO", tools.ActiveTool.Name)
        Assert.Equal(8, tools.ActiveTool.Zones.Count)
        Assert.Equal(10, tools.ActiveTool.Groups.Count)

        ' The flag refuses an existing file: True succeeds only while M1 is new, False overwrites
        ' it, and a second True then fails.
        Assert.True(tools.CreateNewTool("M1", True))
        Assert.True(tools.CreateNewTool("M1", False))
        Assert.False(tools.CreateNewTool("M1", True))
        ' GetLocalToolByFilename takes the name with or without .FTF, as the reload below shows.
        Dim t = tools.GetLocalToolByFilename("M1")
        Assert.Equal("M1", t.Name)
        t.Zones(0).TempSetPoint = 230
        ' A zone name set through Name is read back through Caption after the reload.
        t.Zones(0).Name = "Düse 1"
        t.Zones(1).GroupKey = "B"
        t.Zones(2).isActiv = False
        t.RFID = "4711"
        t.Save()

        ' Reloading from file proves each change went through Save: set point, name, group key and
        ' the inactive third zone.
        t = tools.GetLocalToolByFilename("M1.FTF")
        Assert.Equal(8, t.Zones.Count)
        Assert.Equal(230.0, t.Zones(0).TempSetPoint)
        Assert.Equal("Düse 1", t.Zones(0).Caption)
        Assert.Equal("B", t.Zones(1).Group.Key)
        Assert.False(t.Zones(2).isActiv)

        ' SaveAs keeps the same flag rule as CreateNewTool; the copy carries the new name but the
        ' zone values of the source.
        Assert.True(t.SaveAs("M2", True))
        Assert.True(t.SaveAs("M2", False))
        Assert.False(t.SaveAs("M2", True))
        Dim t2 = tools.GetLocalToolByFilename("M2")
        Assert.Equal("M2", t2.Name)
        Assert.Equal(230.0, t2.Zones(0).TempSetPoint)

        ' The RFID lookup gives a name that starts with M1, without the assert pinning what may
        ' follow; an unknown tag gives an empty string.
        Assert.StartsWith("M1", tools.GetToolnameByRFID("4711"))
        Assert.Equal("", tools.GetToolnameByRFID("999"))

        ' The local list comes back in name order here, M1, M2, VARIO, and Delete on an item
        ' removes its .FTF from ToolsPath.
        Dim names = tools.GetToolFileItems(eToolLocation.tlLocal).Select(Function(i) i.Toolname).ToArray()
        Assert.Equal(New String() {"M1", "M2", "VARIO"}, names)
        Assert.True(tools.GetToolFileItems(eToolLocation.tlLocal).First(Function(i) i.Toolname = "M2").Delete())
        Assert.False(File.Exists(Path.Combine(clsMain.ToolsPath.FullName, "M2.FTF")))
    End Sub

    ''' <summary>
    ''' The count setters return True only when the count really changes, and the file read back
    ''' after Save has the new zone count.
    ''' </summary>
    <Fact>
    Public Sub Moulds_CountChangesReportSuccess_BrokenFileKeptAsideForItsBackup()
        Dim b = StartNew()
        b.Tools.CreateNewTool("M1", False)
        Dim t = b.Tools.GetLocalToolByFilename("M1")
        Assert.True(t.SetNewZoneCount(6))
        Assert.False(t.SetNewZoneCount(6))
        ' A count of 9 is refused while the device here has 8 zones; the reload at the end shows
        ' the mould kept 6.
        Assert.False(t.SetNewZoneCount(9))
        Assert.True(t.SetNewNVSChannelCount(2))
        Assert.False(t.SetNewNVSChannelCount(2))
        t.Save()
        Assert.Equal(6, b.Tools.GetLocalToolByFilename("M1").Zones.Count)

        ' a value that is no number: the file is kept as M1.FTF-err and the backup of the last save is loaded
        Dim ftf = Path.Combine(clsMain.ToolsPath.FullName, "M1.FTF")
        ' StartupTime holds text where a number belongs, so the file cannot be loaded: its content
        ' is kept in M1.FTF-err, and the mould still comes up as M1 with 8 zones.
        File.WriteAllText(ftf, "<fitronTP><Tool Name=""M1"" StartupTime=""soon"" /></fitronTP>")
        t = b.Tools.GetLocalToolByFilename("M1")
        Assert.Equal("M1", t.Name)
        Assert.Equal(8, t.Zones.Count)
        Assert.Contains("soon", File.ReadAllText(ftf & "-err"))

        ' a broken default mould and no last mould in the ini: the start rebuilds it from the factory template
        Dim app = NewAppFolder()
        ' A default mould whose XML ends mid-tag, in a new folder whose ini names no last mould:
        ' the start still ends with an active VARIO of 8 zones.
        File.WriteAllText(Path.Combine(app.CreateSubdirectory("Tools").FullName, "VARIO.FTF"), "<fitronTP><Tool Name=""VARIO"" MaxTemp=""abc""")
        With Start(app).Tools.ActiveTool
            Assert.Equal("VARIO", .Name)
            Assert.Equal(8, .Zones.Count)
        End With
    End Sub

    ''' <summary>
    ''' Copying to the stick fails while no stick is plugged; with one, CopyTo keeps the
    ''' CreateNewTool flag rule, True refusing the file already there.
    ''' </summary>
    <Fact>
    Public Sub Moulds_CopyToAndFromUSBStick()
        Dim b = StartNew()
        b.Tools.CreateNewTool("M1", False)
        Dim item = b.Tools.GetToolFileItems(eToolLocation.tlLocal).First(Function(i) i.Toolname = "M1")
        Assert.False(item.CopyTo(eToolLocation.tlUSB, False))

        Dim stick = PlugUSBStick()
        Assert.True(item.CopyTo(eToolLocation.tlUSB, True))
        Assert.True(item.CopyTo(eToolLocation.tlUSB, False))
        Assert.False(item.CopyTo(eToolLocation.tlUSB, True))
        Assert.True(File.Exists(Path.Combine(stick.FullName, "M1.FTF")))

        ' After the local file is deleted the stick holds the only copy, and copying it back makes
        ' M1 loadable again.
        Assert.True(item.Delete())
        Dim usbItem = b.Tools.GetToolFileItems(eToolLocation.tlUSB).Single()
        Assert.Equal("M1", usbItem.Toolname)
        Assert.True(usbItem.CopyTo(eToolLocation.tlLocal, False))
        Assert.Equal("M1", b.Tools.GetLocalToolByFilename("M1").Name)
    End Sub

    ''' <summary>
    ''' Each V1 mould XML in V1_Tools becomes a local mould and its source is renamed from .XML to
    ''' .DONE, so a second import finds nothing and returns 0.
    ''' </summary>
    <Fact>
    Public Sub Moulds_ImportsV1ToolsFolder()
        Dim app = NewAppFolder()
        Dim b = Start(app)
        Dim v1 = Directory.CreateDirectory(Path.Combine(app.FullName, "V1_Tools"))
        File.WriteAllText(Path.Combine(v1.FullName, "OLD.XML"),
            "<Werkzeugdaten><Werkzeug>OLD1</Werkzeug><AktiveZonenAnzahl>4</AktiveZonenAnzahl>" &
            "<UeberwachungGruppeB>1</UeberwachungGruppeB><PUeberwachungLimitB>30</PUeberwachungLimitB>" &
            "<grTGrenzPlus>15</grTGrenzPlus><grBoostTime>3</grBoostTime>" &
            "<Zone Nr=""2""><Gruppe>66</Gruppe><ZName>Verteiler links</ZName><Activ>1</Activ>" &
            "<SollTemperatur>240</SollTemperatur><SollStrom>35</SollStrom><Absenkung>150</Absenkung><PSoll>35</PSoll></Zone>" &
            "<UeberwachungGruppeI>True</UeberwachungGruppeI><PUeberwachungLimitI>40</PUeberwachungLimitI>" &
            "<UeberwachungGruppeJ>True</UeberwachungGruppeJ><PUeberwachungLimitJ>50</PUeberwachungLimitJ>" &
            "<Zone Nr=""3""><Gruppe>73</Gruppe></Zone><Zone Nr=""4""><Gruppe>74</Gruppe></Zone>" &
            "</Werkzeugdaten>")

        Assert.Equal(1, b.Tools.ImportV1Tools())
        Assert.True(File.Exists(Path.Combine(v1.FullName, "OLD.DONE")))
        Assert.False(File.Exists(Path.Combine(v1.FullName, "OLD.XML")))

        ' The new mould is named by Werkzeug, OLD1, not by the file name OLD.
        Dim t = b.Tools.GetLocalToolByFilename("OLD1")
        Assert.Equal(4, t.Zones.Count)
        Assert.Equal(15.0, t.TempUpperLevel)
        Assert.Equal(3, t.BoostTime)
        Assert.True(t.GetGroupByKey("B").isLeakControlled)
        Dim z = t.GetZoneByNo(2)
        Assert.Equal("Verteiler l", z.Name)
        Assert.Equal("B", z.GroupKey)
        Assert.Equal(240.0, z.TempSetPoint)
        Assert.Equal(3.5, z.CurrentSetPoint)
        Assert.Equal(150.0, z.TempReduction)
        Assert.Equal(3.5, z.Parameter_P)
        ' The tool has no group I: V1 groups I and J are its J and K.
        Assert.True(t.GetGroupByKey("J").isLeakControlled AndAlso t.GetGroupByKey("K").isLeakControlled)
        ' The V1 limits 40 and 50 become the rate levels of J and K, and zones 3 and 4, in V1
        ' groups 73 and 74, land in J and K.
        Assert.Equal({40, 50}, {t.GetGroupByKey("J").RateLevel, t.GetGroupByKey("K").RateLevel})
        Assert.Equal({"J", "K"}, {t.GetZoneByNo(3).Group.Key, t.GetZoneByNo(4).Group.Key})
        ' A zone given nothing but a group takes the mould's minimum display temperature.
        Assert.Equal(t.MinTempDisplay, t.GetZoneByNo(3).MinTempDisplay)
        Assert.Equal(0, b.Tools.ImportV1Tools())
    End Sub

    ' The device init "SN123 12" through the program's own start (tests/StartDriver answers the message boxes and
    ' closes the main window), with its own heating module stand-in and the side controllers at 127.0.0.1.
    <Fact>
    Public Sub DeviceInit_ImportsV1Moulds_NewZonesGetTheirPhases_ProcessEndsWithItsWindow()
        ' The real executables run from a copied app folder as a separate mono process, so the
        ' device init writes only into this folder.
        Dim app = NewAppFolder()
        For Each f In {"Sellator.exe", "StartDriver.exe"}
            File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, f), Path.Combine(app.FullName, f))
        Next
        Dim factory = File.ReadAllText(Path.Combine(app.FullName, "System", "MasterClear", "FitronTP.ini"))
        File.WriteAllText(Path.Combine(app.FullName, "System", "FitronTP.ini"),
            Text.RegularExpressions.Regex.Replace(factory, "172\.25\.254\.\d+", "127.0.0.1"), Text.Encoding.Unicode)
        Dim v1 = Directory.CreateDirectory(Path.Combine(app.FullName, "V1_Tools"))
        ' Two V1 moulds with 4 and 6 active zones; after the init each .FTF must hold exactly that
        ' many Zone elements.
        For Each m In {"ANNA", "BERT"}
            File.WriteAllText(Path.Combine(v1.FullName, m & ".XML"), "<Werkzeugdaten><Werkzeug>" & m &
                "</Werkzeug><AktiveZonenAnzahl>" & If(m = "ANNA", 4, 6) & "</AktiveZonenAnzahl>" &
                "<Zone Nr=""1""><SollTemperatur>220</SollTemperatur></Zone></Werkzeugdaten>")
        Next
        ' StartDriver.exe gets the init argument SN123 12; its standard output carries the MSG,
        ' ZONES and PHASES lines checked below, and SN123 turns up again in V1Update.txt.
        Dim psi As New ProcessStartInfo("mono", "StartDriver.exe SN123 12") With {
            .WorkingDirectory = app.FullName, .UseShellExecute = False, .RedirectStandardOutput = True}
        ' The child process gets its own STUB_STATE folder inside this app folder.
        psi.EnvironmentVariables("STUB_STATE") = Directory.CreateDirectory(Path.Combine(app.FullName, "stubstate")).FullName
        Using p = Process.Start(psi)
            ' The output is read asynchronously before the wait, so a full output pipe cannot
            ' stall the child while the test waits for it to exit.
            Dim output = p.StandardOutput.ReadToEndAsync()
            Dim ended = p.WaitForExit(60000)
            ' After 60 seconds the process is killed, and whatever it printed goes into the
            ' failure message.
            If Not ended Then p.Kill()
            output.Wait(5000)
            Assert.True(ended, "still running after its main window: " & output.Result)
            Assert.Contains("MSG 2 moulds imported!", output.Result)
            Assert.Contains("ZONES 12", output.Result)
            ' Twelve phase digits: the first 8 are not checked, and the four new zones 9 to 12
            ' must get 2, 0, 1 and 2.
            Assert.Matches("PHASES (\d,){8}2,0,1,2\s", output.Result)
        End Using
        For Each m In {"ANNA", "BERT"}
            Dim ftf = File.ReadAllText(Path.Combine(app.FullName, "Tools", m & ".FTF"))
            Assert.Equal(If(m = "ANNA", 4, 6), Text.RegularExpressions.Regex.Matches(ftf, "<Zone ").Count)
            Assert.True(File.Exists(Path.Combine(v1.FullName, m & ".DONE")))
        Next
        Assert.Contains("SN=SN123", File.ReadAllText(Path.Combine(app.FullName, "V1Update.txt")))
    End Sub

    ' ---------- users ----------

    <Fact>
    Public Sub Users_LogonLogoffAutoLogoffAndPasswords()
        ' Logon takes a level and a password and returns whether it was accepted; a wrong password
        ' is refused, and so is an empty one for LevelZero and MasterKey.
        Dim b = StartNew()
        Assert.False(b.Logon(eUserLevel.ulAdmin, "1111"))
        Assert.False(b.Logon(eUserLevel.ulLevelZero, ""))
        Assert.False(b.Logon(eUserLevel.ulMasterKey, ""))
        Assert.True(b.Logon(eUserLevel.ulAdmin, "3333"))
        Assert.True(b.IsUserLoggedOn)
        Assert.Equal(eUserLevel.ulAdmin, b.UserLevel)
        Assert.False(b.Logon(eUserLevel.ulUser, "1111"))

        ' The logoff deadline is moved as the clock would move it.
        Assert.False(b.isDOAutoLOGOFF())
        ' Logged on at minute 0: after 8 minutes no logoff is due, after 10 it is, so the deadline
        ' lies after 8 and by 10 minutes; ResetAutoLogOffProcess starts the wait over.
        MinutesPass(b, 8)
        Assert.False(b.isDOAutoLOGOFF())
        MinutesPass(b, 2)
        Assert.True(b.isDOAutoLOGOFF())
        b.ResetAutoLogOffProcess()
        Assert.False(b.isDOAutoLOGOFF())

        ' After Logoff the level falls back to user and no auto logoff is reported any more.
        b.Logoff()
        Assert.False(b.IsUserLoggedOn)
        Assert.Equal(eUserLevel.ulUser, b.UserLevel)
        Assert.False(b.isDOAutoLOGOFF())

        ' The setup man password can be changed but the master key one cannot; ResetPasswords
        ' brings the default back, so the old password works again.
        Assert.True(b.ChangePasswort(eUserLevel.ulSetupMan, "4711"))
        Assert.False(b.ChangePasswort(eUserLevel.ulMasterKey, "4711"))
        Assert.False(b.Logon(eUserLevel.ulSetupMan, "2222"))
        Assert.True(b.Logon(eUserLevel.ulSetupMan, "4711"))
        b.Logoff()
        b.ResetPasswords()
        Assert.True(b.Logon(eUserLevel.ulSetupMan, "2222"))
    End Sub

    ''' <summary>
    ''' Moving the private deadline m_AutoLogOffTime back by the given minutes has the same effect
    ''' on isDOAutoLOGOFF as that much time passing, without waiting.
    ''' </summary>
    Private Shared Sub MinutesPass(b As SellatorBase, minutes As Integer)
        Dim f = GetType(SellatorBase).GetField("m_AutoLogOffTime", BindingFlags.NonPublic Or BindingFlags.Instance)
        f.SetValue(b, CDate(f.GetValue(b)).AddMinutes(-minutes))
    End Sub

    ''' <summary>
    ''' USB key logon fails without a stick, with an empty Key folder, and with Master.Key and
    ''' JetMaster.Key whose content is not what it looks for; nobody is logged on afterwards.
    ''' </summary>
    <Fact>
    Public Sub Users_USBKeyWithoutStickOrWithoutMarkerIsRefused()
        Dim b = StartNew()
        Assert.False(b.LogonByUSBKey())
        Dim key = Directory.CreateDirectory(Path.Combine(PlugUSBStick().FullName, "Key"))
        Assert.False(b.LogonByUSBKey())
        File.WriteAllText(Path.Combine(key.FullName, "Master.Key"), "no marker here")
        File.WriteAllText(Path.Combine(key.FullName, "JetMaster.Key"), "no marker here")
        Assert.False(b.LogonByUSBKey())
        Assert.False(b.IsUserLoggedOn)
    End Sub

    ' ---------- units, language, dictionary, phases ----------

    <Fact>
    Public Sub DisplayUnits_CelsiusFahrenheitKelvinAndDifferences()
        ' System temperatures are Celsius and the display converts: in Fahrenheit 100 gives 100 ×
        ' 1.8 + 32 = 212, while a difference of 10 gives 18, the factor without the offset.
        Dim b = StartNew()
        Assert.Equal(100.0, b.GetDisplayTemp(100))
        b.SystemSettings.TempUnit = eTempUnit.tuFahrenheit
        Assert.Equal(212.0, b.GetDisplayTemp(100))
        Assert.Equal(18.0, b.GetDisplayTempDiffOnly(10))
        Assert.Equal(100.0, b.GetSystemTemp(212))
        Assert.Equal(10.0, b.GetSystemTempDiffOnly(18))
        b.SystemSettings.TempUnit = eTempUnit.tuKelvin
        ' Kelvin adds 273.15 to a temperature but leaves a difference unchanged; the values are
        ' compared to 6 decimal places since 373.15 is not exact as a Double.
        Assert.Equal(373.15, b.GetDisplayTemp(100), 6)
        Assert.Equal(10.0, b.GetDisplayTempDiffOnly(10))
        Assert.Equal(100.0, b.GetSystemTemp(373.15), 6)
    End Sub

    <Fact>
    Public Sub Language_TextsFromFileFallBackToReferenceAndKeepDefaults()
        Dim b = StartNew()
        Dim lang = b.Language
        ' Twelve languages; AccessLevelAdmin reads Admin in each of the sampled language numbers
        ' 1, 2, 4, 8 and 12.
        Assert.Equal(12, lang.LanguageCount)
        For Each no In {1, 2, 4, 8, 12}
            b.SystemSettings.LanguageNo = no
            Assert.Equal("Admin", lang.GetText("AccessLevelAdmin", "?"))
        Next
        b.SystemSettings.LanguageNo = 1
        Assert.Equal("DE", lang.ShortCut)
        Assert.Equal("User", b.UserLevelText)
        ' A key missing from the file returns the default given on first use and keeps it: the
        ' later call with another default still gets Neu.
        Assert.Equal("Neu", lang.GetText("KeyNotInFile", "Neu"))
        Assert.Equal("Neu", lang.GetText("KeyNotInFile", "Anders"))

        ' a language's flag is its gif in System/Flags
        Dim item = lang.GetLanguages()(0)
        ' A language's flag is read from the gif at its FlagFileName, so a 4 by 3 gif written
        ' there gives an Image 4 pixels wide.
        Using gif As New Drawing.Bitmap(4, 3)
            gif.Save(item.FlagFileName, Drawing.Imaging.ImageFormat.Gif)
        End Using
        Assert.Equal(4, item.Image.Width)
    End Sub

    <Fact>
    Public Sub ZoneNameDictionary_DefaultsAddAndDelete()
        ' The German dictionary starts with 6 zone names; adding one and deleting one leaves 6
        ' lines in Dictionary_DE.txt, which shows each change is written to the file.
        Dim lang = StartNew().Language
        Assert.Equal(6, lang.DictionaryEntries.Count)
        Assert.True(lang.DictionaryEntries.Contains("Anguss"))
        lang.DictionaryAddEntry("Heißkanal")
        lang.DictionaryDeleteEntry("Anguss")
        Dim lines = File.ReadAllLines(Path.Combine(clsMain.SystemPath.FullName, "Dictionary_DE.txt"))
        Assert.Equal(6, lines.Length)
        Assert.Contains("Heißkanal", lines)
        Assert.DoesNotContain("Anguss", lines)
    End Sub

    ' ---------- network ----------

    ' /sbin/ip and /sbin/route only record their call in the sandbox; $STUB_STATE/ip.out is what ip prints.
    <Fact>
    Public Sub Network_DHCPGatewayFromTheRouteListAndANewGatewayReplacesTheDefaultRoutes()
        ' Needs the sandbox, where /sbin/ip and /sbin/route only log their calls to calls.log and
        ' ip prints what ip.out holds.
        RequireSandbox("NetTools runs /sbin/ip and /sbin/route")
        Dim state = Environment.GetEnvironmentVariable("STUB_STATE")
        Directory.CreateDirectory("/RW/Config")
        ' The DHCP file in /RW/Config makes this the DHCP case, where the gateway is read from the
        ' default route in ip's route list.
        File.Create("/RW/Config/DHCP").Close()
        File.WriteAllText(Path.Combine(state, "ip.out"), "default via 10.1.2.254 dev eth0 proto dhcp" & vbLf & "10.1.2.0/24 dev eth0 scope link" & vbLf)
        Try
            Dim net As New NetTools
            Assert.Equal("10.1.2.254", net.ReadDefaultGateway())
            ' A new gateway must flush the default routes before adding its own.
            net.SetNewDefaultGateway("10.1.2.1")
            Dim calls = File.ReadAllLines(Path.Combine(state, "calls.log"))
            Dim flush = Array.IndexOf(calls, "/sbin/ip route flush 0/0")
            ' The flush line must be there and come before the route add line; if the add line is
            ' missing, IndexOf gives -1, the range becomes 0 to -2 and the check fails too.
            Assert.InRange(flush, 0, Array.IndexOf(calls, "/sbin/route add default gw 10.1.2.1 eth0") - 1)
        Finally
            ' The files under /RW/Config are shared by the whole sandbox, so they are removed
            ' whatever the test's outcome.
            File.Delete(Path.Combine(state, "ip.out"))
            File.Delete("/RW/Config/DHCP")
            File.Delete("/RW/Config/Gateway")
        End Try
    End Sub

    ''' <summary>
    ''' From this Phases.def zone 1 ends on L2, zone 2 on L1, zone 4 on L3 and zone 5, not in the
    ''' file, on L2; the lines for 99 and junk leave the count at 8.
    ''' </summary>
    <Fact>
    Public Sub PhasesDef_LoadedIntoZoneConnectorsAtStart()
        Dim app = NewAppFolder()
        File.WriteAllLines(Path.Combine(app.FullName, "System", "Phases.def"), {"1;;x", "2;x", "4;;", "99;x", "junk"})
        Dim c = Start(app).ZoneConnectors
        Assert.True(c.isPhaseDefinitionAvailable())
        Assert.Equal(8, c.Count)
        Assert.Equal(ePhaseConnector.L2, c(0).Connector)
        Assert.Equal(ePhaseConnector.L1, c(1).Connector)
        Assert.Equal(ePhaseConnector.L3, c(3).Connector)
        Assert.Equal(ePhaseConnector.L2, c(4).Connector)
    End Sub

    ' ---------- logs and exports ----------

    <Fact>
    Public Sub Logbook_WrittenOnStickPerMouldAndExportedAsLog()
        ' A log is written only while a stick is plugged: the process start without one leaves no
        ' log file.
        StartNew()
        Dim t As New Tool("Mould1")
        t.Logbook.LogProcessStart()
        Assert.Empty(t.Logbook.GetLogFiles())

        Dim stick = PlugUSBStick()
        t.Logbook.LogProcessStart()
        ' The same temperature error logged twice gives one line in the export.
        t.Logbook.LogTempError(1, 200, 215, True)
        t.Logbook.LogTempError(1, 200, 215, True)
        t.Logbook.LogCurrentError(2, 3.5, 1.2, True)
        t.Logbook.LogProcessEnd()
        ' Mould10 begins with Mould1, yet its log is not listed for Mould1.
        Dim other As New Tool("Mould10")
        other.Logbook.LogProcessStart()
        other.Logbook.LogProcessEnd()

        Dim logFile = Assert.Single(t.Logbook.GetLogFiles())
        Assert.Equal("Mould1", logFile.Mouldname)
        Assert.True(t.Logbook.ExportLogBook(logFile))
        ' The export is written to the stick under the .RAW file's name with .LOG in place of
        ' .RAW.
        Dim lines = File.ReadAllLines(Path.Combine(stick.FullName, logFile.FileInfo.Name.Replace(".RAW", ".LOG")))
        Assert.Equal("Mould        : Mould1", lines(1))
        ' Four header lines, the second naming the mould, then the four entries; the temperature
        ' line reads actual of set point, 215 of 200.
        Assert.Equal(4 + 4, lines.Length)
        Assert.EndsWith("Process Start", lines(4))
        Assert.EndsWith("Upper temp - Zone 1 (215 of 200)", lines(5))
        Assert.Contains("current error - Zone 2", lines(6))
        Assert.EndsWith("Process End", lines(7))
    End Sub

    <Fact>
    Public Sub ProtokollLog_AppendsOnlyWhenItsFileIsOnTheStick()
        ' Protocol lines go only to a Protocol.txt that already exists on the stick; without a
        ' stick or without the file nothing is created.
        Dim b = StartNew()
        b.ProtokollLog.Log("no stick")
        Dim stick = PlugUSBStick()
        b.ProtokollLog.Log("no file")
        Assert.Empty(stick.GetFiles())

        Dim f = Path.Combine(stick.FullName, "Protocol.txt")
        ' With the file present, the old content stays in front, a Log Started line is added and
        ' then each entry, each after a tab.
        File.WriteAllText(f, "old" & vbLf)
        b.ProtokollLog.Log("zones on")
        b.ProtokollLog.Log("zones off")
        Dim text = ReadShared(f)
        Assert.StartsWith("old", text)
        Assert.Contains(vbTab & "Log Started", text)
        Assert.Contains(vbTab & "zones on", text)
        Assert.Contains(vbTab & "zones off", text)
        Assert.DoesNotContain("no file", text)
    End Sub

    <Fact>
    Public Sub Mould_CurveDataAndDiagnosisReportExportedToStick()
        ' Curve data and the diagnosis report need a stick, and their flag works like
        ' CreateNewTool's: True refuses an existing file.
        Dim b = StartNew()
        Dim t = b.Tools.ActiveTool
        t.Zones(0).TempSetPoint = 200
        t.Zones(0).CANUpdateTempActualValue(150, 650)
        Assert.False(t.ExportCurveData(False))

        Dim stick = PlugUSBStick()
        Assert.True(t.ExportCurveData(True))
        Assert.True(t.ExportCurveData(False))
        Assert.False(t.ExportCurveData(True))
        Dim csv = File.ReadAllLines(Path.Combine(stick.FullName, "VARIO_CURVE_DATA.CSV"))
        ' 3 header lines and 3600 rows; row 0 holds zone 1's set point 200, actual 150 and 0, and
        ' NaN for zone 2, which had no reading.
        Assert.Equal(3 + 3600, csv.Length)
        Assert.StartsWith("Zones;Zone 1;;;Zone 2;;;", csv(0))
        Assert.StartsWith("0;200;150;0;NaN;NaN;NaN;", csv(3))

        Assert.True(t.ExportDiagnosticReport(False))
        Assert.False(t.ExportDiagnosticReport(True))
        ' The report is read back from VARIO.FDF as a documentation mould, with device type
        ' FitronTP, status Part1Failed and all 8 zones.
        Dim docu As New Tool(New FileInfo(Path.Combine(stick.FullName, "VARIO.FDF")), True)
        Assert.Equal("FitronTP", docu.DocuDiagnosticDeviceType)
        Assert.Equal(CInt(eToolDiagStatus.Part1Failed), docu.DocuDiagnosticStatus)
        Assert.Equal(8, docu.Zones.Count)
    End Sub

    ' ---------- zone rules ----------

    <Fact>
    Public Sub ZoneRules_EffectiveSetPointFollowsStartupReductionAndBoost()
        ' TempSetPointEffectiv is 0 while zones are off or not yet regulating; start-up gives 100
        ' for a set point of 200, regulating gives the set point and reduction gives
        ' TempReduction, 120.
        Dim b = StartNew()
        Dim st = b.SystemState
        Dim z = b.Tools.ActiveTool.Zones(0)
        z.TempSetPoint = 200
        z.TempReduction = 120
        z.TempBoost = 20
        Assert.Equal(0.0, z.TempSetPointEffectiv)
        st.OperationMode = eOperationMode.RegulationZonesOn
        Assert.Equal(0.0, z.TempSetPointEffectiv)
        st.SystemRegulationMode = eSystemRegulationMode.StartUpInProcess
        Assert.Equal(100.0, z.TempSetPointEffectiv)
        st.SystemRegulationMode = eSystemRegulationMode.Regulating
        Assert.Equal(200.0, z.TempSetPointEffectiv)
        ' Reduction is switched off before boost is enabled, so 220 is boost alone: set point 200
        ' plus TempBoost 20.
        st.EnableReduction(False)
        Assert.Equal(120.0, z.TempSetPointEffectiv)
        st.DisableReduction()
        st.EnableBoost(False)
        Assert.Equal(220.0, z.TempSetPointEffectiv)
        st.DisableBoost()
        Assert.Equal(200.0, z.TempSetPointEffectiv)
        st.OperationMode = eOperationMode.RegulationZonesOff
        Assert.Equal(0.0, z.TempSetPointEffectiv)
    End Sub

    <Fact>
    Public Sub ZoneRules_ToleranceBandsGiveWarningsAndAlarm1()
        ' Bands are relative to the set point 200: upper 10 puts 209 inside and 211 over, lower 5
        ' puts 194 under.
        Dim b = StartNew()
        Dim t = b.Tools.ActiveTool
        t.TempUpperLevel = 10
        t.TempLowerLevel = 5
        Dim z = t.Zones(0)
        z.TempSetPoint = 200
        z.CANUpdateTempActualValue(209, 650)
        Assert.False(z.isTempWarning)
        z.CANUpdateTempActualValue(211, 650)
        Assert.True(z.isOverTemperature)
        Assert.False(z.isUnderTemperature)
        z.CANUpdateTempActualValue(194, 650)
        Assert.True(z.isTempWarning)
        Assert.True(z.isUnderTemperature)
        Assert.False(z.isOverTemperature)

        b.SystemState.OperationMode = eOperationMode.RegulationZonesOn
        b.SystemState.SystemRegulationMode = eSystemRegulationMode.Regulating
        ' Alarm 1 is computed only on demand: 194 with zones on and regulating sets it, and 200
        ' clears it at the next calculation.
        b.SystemState.CalculateIsAlarm1ContactCondition()
        Assert.True(b.SystemState.isAlarm1ContactCondition)
        z.CANUpdateTempActualValue(200, 650)
        b.SystemState.CalculateIsAlarm1ContactCondition()
        Assert.False(b.SystemState.isAlarm1ContactCondition)
    End Sub

    <Fact>
    Public Sub ZoneRules_SensorBreakAndReversedSensor()
        ' With a sensor maximum of 650, a reading of 700 counts as a sensor break and -5 as a
        ' reversed sensor.
        Dim z = StartNew().Tools.ActiveTool.Zones(0)
        z.TempSetPoint = 200
        z.CANUpdateTempActualValue(200, 650)
        Assert.Equal(eSensorState.seNoError, z.SensorState)
        z.CANUpdateTempActualValue(700, 650)
        Assert.Equal(eSensorState.seSensorBreak, z.SensorState)
        Assert.True(z.isTempWarning)
        Assert.True(z.isAdjusterModeSummary)
        ' A break stores NaN as the actual temperature in long-term storage and shows as a
        ' warning; a good reading clears the state again.
        Assert.True(Double.IsNaN(z.GetLongTermStorageValue(eLongTermEntryTyp.TempActual, 0)))
        z.CANUpdateTempActualValue(200, 650)
        Assert.Equal(eSensorState.seNoError, z.SensorState)
        z.CANUpdateTempActualValue(-5, 650)
        Assert.Equal(eSensorState.seReverseConnect, z.SensorState)
        Assert.True(z.hasSensorError)
    End Sub

    <Fact>
    Public Sub ZoneRules_MonitoringZoneUnlinksFollowersWarnsOnOwnBandAndDrivesAlarm2()
        ' Making zone 2 a monitoring zone detaches zones 1 and 3, which had it as parallel zone,
        ' and its group shows M.
        Dim b = StartNew()
        Dim zs = b.Tools.ActiveTool.Zones
        Dim m = zs(1)
        zs(0).ParallelZoneNo = 2
        zs(2).ParallelZoneNo = 2
        m.TempSetPoint = 60
        m.ZoneTyp = eZoneTyp.ztMonitoring
        Assert.False(zs(0).hasParallelZone)
        Assert.False(zs(2).hasParallelZone)
        Assert.Equal("M", m.GroupDisplayText)

        m.TempMonitoringUpper = 5
        m.TempMonitoringLower = 3
        m.MonitoringZoneAlarmAction = eMonitoringZoneAlarmAction.Alarm2
        b.SystemSettings.AlarmContactTwoUse = eAlarmContactTwoUse.MonitorZones
        b.SystemState.OperationMode = eOperationMode.RegulationZonesOn
        b.SystemState.SystemRegulationMode = eSystemRegulationMode.Regulating
        ' This monitoring zone is not heated: its effective set point stays 0 even while
        ' regulating.
        Assert.Equal(0.0, m.TempSetPointEffectiv)
        ' Set point 60 with upper 5 and lower 3: 64 is inside 65, while 56 is under 57 and warns,
        ' and with action Alarm2 and contact two on MonitorZones that sets the alarm 2 condition.
        m.CANUpdateTempActualValue(64, 650)
        b.SystemState.CalculateIsAlarm2ContactCondition()
        Assert.False(b.SystemState.isAlarm2ContactCondition)
        m.CANUpdateTempActualValue(56, 650)
        Assert.True(m.isTempWarning)
        b.SystemState.CalculateIsAlarm2ContactCondition()
        Assert.True(b.SystemState.isAlarm2ContactCondition)
    End Sub

    <Fact>
    Public Sub ZoneRules_DiagnosisVerdictsFromCurrentAndSensor()
        ' Each zone gets one kind of input: zone 1 none, zone 2 a reversed sensor, zone 3 a break,
        ' zones 4 and 5 currents 15 and 18, zone 6 current 4 with a reversed sensor, zone 7 4.8
        ' against a set 5, zone 8 inactive.
        Dim b = StartNew()
        Dim t = b.Tools.ActiveTool
        Dim z = t.Zones
        z(1).CANUpdateTempActualValue(-5, 650)
        z(2).CANUpdateTempActualValue(700, 650)
        z(3).CANUpdateCurrentInstalledValue(15)
        z(4).CANUpdateCurrentInstalledValue(18)
        z(5).CANUpdateCurrentInstalledValue(4)
        z(5).CANUpdateTempActualValue(-5, 650)
        z(6).CurrentSetPoint = 5
        z(6).CANUpdateCurrentInstalledValue(4.8)
        z(7).isActiv = False

        Assert.Equal(eZoneDiagStatus.zde1, z(0).Diagnostic.Status)
        Assert.Equal(eZoneDiagStatus.zde2, z(1).Diagnostic.Status)
        Assert.Equal(eZoneDiagStatus.zde3, z(2).Diagnostic.Status)
        Assert.Equal(eZoneDiagStatus.zde11, z(3).Diagnostic.Status)
        Assert.Equal(eZoneDiagStatus.zde12, z(4).Diagnostic.Status)
        Assert.Equal(eZoneDiagStatus.zde5, z(5).Diagnostic.Status)
        Assert.Equal(eZoneDiagStatus.zdePart1NoError, z(6).Diagnostic.Status)
        Assert.Equal(eZoneDiagStatus.zde7, z(7).Diagnostic.Status)
        ' With these zones failing, the mould as a whole reports Part1Failed.
        Assert.Equal(eToolDiagStatus.Part1Failed, t.DiagnosticStatus)

        ' Verdicts follow each update: current 2 against a set 5 gives zde6, current on the
        ' inactive zone gives zde9, and IgnoreOverCurrent lifts zone 4 from zde11 to no error.
        z(6).CANUpdateCurrentInstalledValue(2)
        Assert.Equal(eZoneDiagStatus.zde6, z(6).Diagnostic.Status)
        z(7).CANUpdateCurrentInstalledValue(4)
        Assert.Equal(eZoneDiagStatus.zde9, z(7).Diagnostic.Status)
        z(3).IgnoreOverCurrent = True
        Assert.Equal(eZoneDiagStatus.zdePart1NoError, z(3).Diagnostic.Status)
    End Sub

End Class
