''' <summary>
''' Runs the TSDExp plug-in end to end through Host, which rebuilds the sample database each time
''' one is made and records the messages the plug-in shows. Most tests call Export and then read the
''' written XML back with Values. Values joins its results with "|", so an empty field between bars
''' means a node that is missing or has no text. SetOption on TSDExportType switches the mode: by
''' default the XML return is written, TSDPersons writes a .tsd file instead, and TSDGroup merges
''' the .tsd files of TSDFolder into the return. Within a test the order of exports matters, because
''' later exports see the files and rows that earlier ones left.
''' </summary>
Public Class TSDExpTests

   ''' <summary>
   ''' Both texts come from the same UIStrings table the plug-in's messages are compared against, so
   ''' a change of wording there breaks no test.
   ''' </summary>
   Private Shared ReadOnly Success As String = UIStrings.SStr(UIStrings.safStrings.msg_ExSuccess)
   Private Shared ReadOnly ExportError As String = UIStrings.SStr(UIStrings.safStrings.str_ExpDataError)

   ' Job 1
   <Fact>
   Public Sub HostLoadsThePluginWithFileMaskAndNoImport()
      ' Made without a Host, so there is no database and no callback. SetOptions must still return
      ' True with Nothing as the record set, and the empty ImportFileMask and the Nothing from
      ' ImportData mark the plug-in as export only.
      Dim plugin As ISAFImportExportNET = New Mellaria.SAF.SAFTSDExpNET.TSDExp()
      Assert.Equal(UIStrings.SStr(UIStrings.safStrings.str_AllFilesMask), plugin.Properties("FileMask"))
      Assert.True(plugin.SetOptions(Nothing, 1))
      Assert.Equal("", plugin.ImportFileMask)
      Assert.Null(plugin.ImportData(Nothing, "tsd.xml"))
   End Sub

   ' Job 2
   <Fact>
   Public Sub StandardExportWritesTheReturnThatPassesTheSchema()
      Dim host As New Host()
      ' A single number as the selection is expected to set Refresh to "RefreshCurrent"; an array
      ' leaves it Nothing, as the test of several documents checks.
      Assert.Equal("RefreshCurrent", host.Export(1, "tsd.xml").Properties("Refresh"))
      ' Messages is compared as a whole, so any extra prompt or error besides the success text
      ' fails the test.
      Assert.Equal({Success}, host.Messages)
      ' The total c118 is the sum of the four amounts before it (400.00 + 250.00 + 40.00 + 10.00 =
      ' 700.00, with c114 at 0). The same holds in the group export (660.00 + 842.00 + 67.60 +
      ' 37.00 = 1606.60).
      Assert.Equal("10000001|2015|3|400.00|0|250.00|40.00|10.00|700.00", host.Values("tsd.xml", "regKood", "c108_Aasta", "c109_Kuu", "c110_Tm", "c114_TmEj", "c115_Sm", "c116_Tk", "c117_Kp", "c118_KohustKokku"))
      ' XPath positions count from 1, so [1] and [2] are the first and second person in document
      ' order.
      Dim person1 = "tsd_L1_0/aIsikList/tsd_L1_A_Isik[1]/"
      Dim person2 = "tsd_L1_0/aIsikList/tsd_L1_A_Isik[2]/"
      ' The rate is written for income code 10 and left out for 21; the 620 amount goes to mvtList.
      Assert.Equal("38001010001|Mari Maasikas|10|1.00|200.00|21||90.00|620|50.00|39002020002|10|0.50|110.00|",
                   host.Values("tsd.xml", person1 & "c1000_Kood", person1 & "c1010_Nimi",
                               person1 & "vmList/tsd_L1_A_Vm[1]/c1020_ValiKood", person1 & "vmList/tsd_L1_A_Vm[1]/c1040_OtMaar", person1 & "vmList/tsd_L1_A_Vm[1]/c1170_Tm",
                               person1 & "vmList/tsd_L1_A_Vm[2]/c1020_ValiKood", person1 & "vmList/tsd_L1_A_Vm[2]/c1040_OtMaar", person1 & "vmList/tsd_L1_A_Vm[2]/c1170_Tm",
                               person1 & "vmList/tsd_L1_A_Vm[2]/mvtList/tsd_L1_A_Mvt/c1150_TuliKood", person1 & "vmList/tsd_L1_A_Vm[2]/mvtList/tsd_L1_A_Mvt/c1160_Summa",
                               person2 & "c1000_Kood", person2 & "vmList/tsd_L1_A_Vm/c1020_ValiKood", person2 & "vmList/tsd_L1_A_Vm/c1040_OtMaar", person2 & "vmList/tsd_L1_A_Vm/c1170_Tm",
                               "tsd_L1_0/aIsikList/tsd_L1_A_Isik[3]"))
      Assert.Equal("37003030003|FI|120|0.50|160.00|0.2500000|40000002|300.00",
                   host.Values("tsd.xml", "tsd_L2_0/aIsikList/tsd_L2_A_Isik/c2000_Kood", "tsd_L2_0/aIsikList/tsd_L2_A_Isik/vmList/tsd_L2_A_Vm/c2020_RiikKood",
                               "tsd_L2_0/aIsikList/tsd_L2_A_Isik/vmList/tsd_L2_A_Vm/c2030_ValiKood", "tsd_L2_0/aIsikList/tsd_L2_A_Isik/vmList/tsd_L2_A_Vm/c2050_OtMaar",
                               "tsd_L2_0/aIsikList/tsd_L2_A_Isik/vmList/tsd_L2_A_Vm/c2170_Tm", "tsd_Inf1_0/c13080_Osatahtsus",
                               "tsd_Inf1_0/tsd_Inf1_1List/tsd_Inf1_1/c13000_EstRegkood", "tsd_Inf1_0/tsd_Inf1_1List/tsd_Inf1_1/c13070_VmMaksustSumma"))
      ' Dates are expected in the form yyyy-MM-dd and amounts with two decimals.
      Assert.Equal("100.00|2015-03-05|70.00|10.00|3|0|15.00|5.00|40.00|11.00|12.00|13.00|14.00",
                   host.Values("tsd.xml", "tsd_L3_0/c3000_VKasum", "tsd_L3_0/tsd_L3_2_TomavaList/tsd_L3_2_Tomava/c3070_Kpv", "tsd_L3_0/tsd_L3_4_AList/tsd_L3_4_A/c3404_YV",
                               "tsd_L4_0/c4000_ElKulu", "tsd_L5_0/c5010_IKiKuu", "tsd_L5_0/c5100_KyKuluKuu", "tsd_L6_0/tsd_L6_1List/tsd_L6_1/c6143_Summa",
                               "tsd_L6_0/tsd_L6_2List/tsd_L6_2/c6230_MSumma", "tsd_L7_0/c7010_VmMaksust", "tsd_L7_0/tsd_L7_1bList/tsd_L7_1b/c7130_VrSumma",
                               "tsd_L7_0/tsd_L7_2List/tsd_L7_2/c7230_OsalusDiv", "tsd_L7_0/tsd_L7_3List/tsd_L7_3/c7410_AyhSmYleVm", "tsd_L7_0/tsd_L7_4List/tsd_L7_4/c7510_AyhSm"))
   End Sub

   <Fact>
   Public Sub PersonWithoutCodeStopsTheExportWithMessageNamingThePerson()
      Dim host As New Host()
      ' A code of a single space must count as missing. The message starts with SAFConnect's two
      ' translated terms joined ("Identity code" and " must have a value"), followed by the
      ' employee's name, and no file is written.
      host.Sql("update EREmployee set IdentityCode=@p0 where ID=@p1", " ", 2)
      host.Export(1, "tsd.xml")
      Assert.StartsWith("Identity code must have a value: Jaan Tamm", host.Messages.Single())
      Assert.False(File.Exists(Path.Combine(host.Folder, "tsd.xml")))
   End Sub

   <Fact>
   Public Sub SchemaErrorIsReportedAndTheFileStaysWritten()
      Dim host As New Host()
      ' With a blank registry code the file stays on disk. The message starts with the str_ErrXML
      ' text and "!" and quotes the validator's error, and Values shows the empty regKood before
      ' 2015.
      host.Sql("update GRCompany set RegNo=@p0 where ID=@p1", "", 1)
      host.Export(1, "tsd.xml")
      Assert.StartsWith(UIStrings.SStr(UIStrings.safStrings.str_ErrXML) & "!", host.Messages.Single())
      Assert.Contains("ERROR:The 'regKood' element is invalid", host.Messages.Single())
      Assert.Equal("|2015", host.Values("tsd.xml", "regKood", "c108_Aasta"))
   End Sub

   <Fact>
   Public Sub WithoutCallbackTheOutcomeGoesToTheErrorProperty()
      Dim host As New Host()
      ' Without a callback nothing reaches Host.MsgBox, so the outcome is read from
      ' Properties("Error"): "OK" after a good export, the message text after a failed one.
      Assert.Equal("OK", host.Export(1, "ok.xml", False).Properties("Error"))
      host.Sql("update EREmployee set IdentityCode=@p0 where ID=@p1", "", 1)
      Assert.StartsWith("Identity code must have a value: Mari Maasikas", host.Export(1, "error.xml", False).Properties("Error"))
      Assert.Empty(host.Messages)
   End Sub

   <Fact>
   Public Sub SeveralSelectedDocumentsExportOnlyTheFirst()
      Dim host As New Host()
      ' Refresh stays Nothing for an array. Month 3, the amount 400.00 and the first person's code
      ' show that document 1's data is what was written.
      Assert.Null(host.Export(New Object() {1, 2}, "tsd.xml").Properties("Refresh"))
      Assert.Equal({Success}, host.Messages)
      Assert.Equal("3|400.00|38001010001", host.Values("tsd.xml", "c109_Kuu", "c110_Tm", "tsd_L1_0/aIsikList/tsd_L1_A_Isik/c1000_Kood"))
   End Sub

   <Fact>
   Public Sub DocumentWithoutAnnexRowsLeavesTheirListsOut()
      Dim host As New Host()
      host.Export(2, "april.xml")
      Assert.Equal({Success}, host.Messages)
      Assert.Equal("4|165.00|||||", host.Values("april.xml", "c109_Kuu", "c118_KohustKokku", "tsd_Inf1_0/*", "tsd_L1_0/*", "tsd_L3_0/*", "tsd_L6_0/*", "tsd_L7_0"))
   End Sub

   <Fact>
   Public Sub NoUsableSelectionEndsWithTheGenericExportError()
      Dim host As New Host()
      ' Neither Nothing nor an array holding text yields a document. Each export ends with the
      ' generic error followed by vbCrLf, and the folder stays empty.
      host.Export(Nothing, "none.xml")
      host.Export(New Object() {"x"}, "text.xml")
      Assert.Equal({ExportError & vbCrLf, ExportError & vbCrLf}, host.Messages)
      Assert.Empty(Directory.GetFiles(host.Folder))
   End Sub

   ' Job 3
   <Fact>
   Public Sub PersonsExportWritesTheTsdFileAndAsksBeforeOverwriting()
      Dim host As New Host()
      ' SetOption updates every SAFOptions row with that key, whatever its UserID, but adds none,
      ' so a key takes effect only if the sample data already has a row for it.
      host.SetOption("TSDExportType", "TSDPersons")
      host.Export(1, "tsd.xml")
      Assert.Equal({Success}, host.Messages)
      ' The persons file takes the name given for the XML, with its extension changed to .tsd. The
      ' file is split on vbCrLf, and only lines beginning with "#" are kept.
      Dim tsd = Path.Combine(host.Folder, "tsd.tsd")
      Dim lines = File.ReadAllText(tsd).Split({vbCrLf}, StringSplitOptions.None).Where(Function(l) l.StartsWith("#")).ToArray()
      Assert.Equal({"#L1", "#L1", "#L1", "#L2"}, lines.Select(Function(l) l.Substring(0, 3)))
      ' Each #L1 line holds the tag and 20 values, 21 fields in all, while the #L2 line below has
      ' 19. lines(1) is the second of the three #L1 lines, with amounts written to four decimals.
      Assert.All(lines.Take(3), Sub(l) Assert.Equal(21, l.Split(vbTab).Length))
      Assert.Equal(Join({"#L1", "38001010001", "Mari Maasikas", "21", "500.0000", "1", "EE", "500.0000", "0.0000", "0.0000", "0.0000", "0.0000", "0.0000", "0.0000", "0.0000", "0.0000", "0.0000", "50.0000", "0.0000", "0.0000", "90.0000"}, vbTab), lines(1))
      Assert.Equal(Join({"#L2", "37003030003", "Matti Virtanen", "FI", "120", "800.0000", "0.5", "FI", "800.0000", "0.0000", "0.0000", "0.0000", "264.0000", "0.0000", "12.8000", "6.4000", "0.0000", "20.0000", "160.0000"}, vbTab), lines(3))
      Assert.False(File.Exists(Path.Combine(host.Folder, "tsd.xml")))

      File.WriteAllText(tsd, "old")
      ' The second export asks before replacing tsd.tsd. With No, the question is the second
      ' message, after the first run's success text, and the old content is kept.
      host.Answer = SAFMsgBoxResult.vbNo
      host.Export(1, "tsd.xml")
      Assert.Equal(UIStrings.SStr(UIStrings.safStrings.msg_OverwriteFile), host.Messages(1))
      Assert.Equal("old", File.ReadAllText(tsd))
   End Sub

   ' Job 4
   <Fact>
   Public Sub GroupExportMergesTheFolderTsdFilesIntoTheReturn()
      Dim host As New Host()
      host.SetOption("TSDExportType", "TSDPersons")
      ' The first export writes march.tsd into Folder. Pointing TSDFolder at that same folder then
      ' makes the group export of document 2 merge it.
      host.Export(1, "march.xml")
      host.SetOption("TSDExportType", "TSDGroup")
      host.SetOption("TSDFolder", host.Folder)
      host.Export(2, "april.xml")
      Assert.Equal({Success, Success}, host.Messages)
      ' April's own totals plus the merged annex 1 and 2 rows.
      Assert.Equal("4|660.00|842.00|67.60|37.00|1606.60|38001010001|39002020002|37003030003",
                   host.Values("april.xml", "c109_Kuu", "c110_Tm", "c115_Sm", "c116_Tk", "c117_Kp", "c118_KohustKokku",
                               "tsd_L1_0/aIsikList/tsd_L1_A_Isik[1]/c1000_Kood", "tsd_L1_0/aIsikList/tsd_L1_A_Isik[2]/c1000_Kood", "tsd_L2_0/aIsikList/tsd_L2_A_Isik/c2000_Kood"))
      ' After the merge a march.tsd.old file exists. Document 2 has no annex 1 rows left in the
      ' database, while document 1 keeps its three.
      Assert.True(File.Exists(Path.Combine(host.Folder, "march.tsd.old")))
      Assert.Equal(0L, host.Sql("select count(*) from WPTSDL1_15 where IDWPTSD_15=@p0", 2))
      Assert.Equal(3L, host.Sql("select count(*) from WPTSDL1_15 where IDWPTSD_15=@p0", 1))
      ' With both documents selected, the rows merged into each of them are deleted again.
      host.Export({1, 2}, "both.xml")
      Assert.Equal(Success, host.Messages(2))
      Assert.Equal(0L, host.Sql("select count(*) from WPTSDL1_15 where IDWPTSD_15=@p0", 2))
      Assert.Equal(3L, host.Sql("select count(*) from WPTSDL1_15 where IDWPTSD_15=@p0", 1))
   End Sub

   <Fact>
   Public Sub GroupMergeReadsOnlyTsdFilesAndTheirL1AndL2Lines()
      Dim host As New Host()
      host.SetOption("TSDExportType", "TSDGroup")
      host.SetOption("TSDFolder", host.Folder)
      ' The merge is expected to accept the tag in lower case (#l2), plain numbers such as 1.6 and
      ' the extension in upper case (.TSD), and to skip the note line and the #X line. b.txt holds
      ' the same line but is not read, so only one annex 2 person appears.
      Dim line = Join({"#l2", "37003030003", "Matti Virtanen", "FI", "120", "100", "1", "FI", "100", "0", "0", "0", "33", "0", "1.6", "0.8", "0", "20", "20"}, vbTab)
      File.WriteAllText(Path.Combine(host.Folder, "a.TSD"), "note" & vbCrLf & "#X" & vbTab & "1" & vbCrLf & line & vbCrLf)
      File.WriteAllText(Path.Combine(host.Folder, "b.txt"), line & vbCrLf)
      host.Export(2, "april.xml")
      Assert.Equal({Success}, host.Messages)
      Assert.Equal("120.00|37003030003|", host.Values("april.xml", "c110_Tm", "tsd_L2_0/aIsikList/tsd_L2_A_Isik/c2000_Kood", "tsd_L2_0/aIsikList/tsd_L2_A_Isik[2]"))
      ' The .old copy of a.TSD is there now and is overwritten; the merged rows of the first export
      ' are gone, so the totals are the same.
      host.Export(2, "again.xml")
      Assert.Equal({Success, Success}, host.Messages)
      Assert.Equal("120.00", host.Values("again.xml", "c110_Tm"))
      ' A short line ends the merge before the head row is read; the rows merged so far are deleted.
      File.WriteAllText(Path.Combine(host.Folder, "c.tsd"), Join({"#L1", "38001010001", "Mari Maasikas", "21", "500", "1", "EE", "500", "0", "0", "0", "0", "0", "0", "0", "0", "0", "50", "0", "0", "90"}, vbTab) & vbCrLf & "#L1" & vbTab & "1" & vbCrLf)
      host.Export(2, "short.xml")
      ' The third message starts with the generic export error, and document 2 again ends with no
      ' annex 1 rows.
      Assert.StartsWith(ExportError, host.Messages(2))
      Assert.Equal(0L, host.Sql("select count(*) from WPTSDL1_15 where IDWPTSD_15=@p0", 2))
   End Sub

   <Fact>
   Public Sub GroupExportWithMissingFolderShowsFolderNotFound()
      Dim host As New Host()
      host.SetOption("TSDExportType", "TSDGroup")
      host.SetOption("TSDFolder", Path.Combine(host.Folder, "missing"))
      ' When TSDFolder points at a folder that does not exist, the first message is the
      ' folder-not-found text and no XML is written.
      host.Export(1, "tsd.xml")
      Assert.Equal(UIStrings.SStr(UIStrings.safStrings.msg_FolderNotFound), host.Messages(0))
      Assert.False(File.Exists(Path.Combine(host.Folder, "tsd.xml")))
   End Sub

End Class
