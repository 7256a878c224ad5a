' Exports one selected document, a row of WPTSD_15, with its annex tables into an XML file whose
' root is tsd_vorm. The saved file is then checked against TSD_schema.xsd from the application
' folder, and the outcome is reported through the host callback or, when there is none, through
' the "Error" entry of the properties. ExportData drives the whole run: it builds SQL from the
' selection filter, reads each query through the connection's InitObject and passes field values
' to AddDOMElement, StartDOMElement and EndDOMElement, which all write into the shared document
' domOB. The user option TSDExportType picks the mode: "TSDGroup" first merges tab-separated
' "#L1"/"#L2" lines from .tsd files into annex 1 and 2 rows and deletes them again in cleanup,
' while "TSDPersons" stops after annex 2 and writes such a .tsd file instead of the XML. Option
' Compare Text makes string comparisons with = and <> in this file ignore case.
Option Compare Text

Imports System.Xml
Imports Mellaria.SAF.VB6Helper.VB6Helper
Imports Mellaria.SAF.ServFunctions.SAFServFunctions

Public Class TSDExp
   Implements Mellaria.SAF.SAFPluginNET.ISAFImportExportNET

   ''' <summary>
   ''' When this callback is Nothing, ExportData writes its result into the "Error" entry of
   ''' mProperties instead of showing a message box.
   ''' </summary>
   Private mCallback As SAFTypeLib.ISAFCallback                    'Down-up communication
   ''' <summary>
   ''' Parameter set shared with the host. The constructor fills "FileMask", and ExportData writes
   ''' "Refresh" when one document is selected and "Error" when no callback is set.
   ''' </summary>
   Private mProperties As SAFTypeLib.ISAFParams
   Private mSAFConnect As SAFTypeLib.ISAFConnect
   ''' <summary>
   ''' Message reported by the cleanup block. ExportData sets it to the generic export error on
   ''' entry and clears it only after the XML has been saved, or after the .tsd text has been
   ''' written. Any jump to lExitFunc before that point therefore ends with this message.
   ''' </summary>
   Private mErrText As String

   ''' <summary>
   ''' Document in which StartDOMElement, AddDOMElement, EndDOMElement and AddDOMAttribute create
   ''' their nodes. ExportData creates it before the first helper call and sets it to Nothing in
   ''' cleanup, so the helpers can work only while an export is running.
   ''' </summary>
   Private domOB As XmlDocument
   ''' <summary>
   ''' Current record set. Each query in ExportData reuses this field and releases it before the
   ''' next query, and cleanup resets its Filter if an error left one open.
   ''' </summary>
   Private mSAFObj As SAFTypeLib.ISAFObject
   Private mRowCount As Integer

   ''' <summary>
   ''' Map from column name to element name, filled by InitializeXMLFieldCollection. ExportData
   ''' looks up each column it copies generically here, so a column with no entry raises an error
   ''' that ends the export.
   ''' </summary>
   Private mXMLFields As Dictionary(Of String, String)

   ''' <summary>
   ''' Text gathered by ValidationEventHandler while the saved file is read back. ExportData clears
   ''' it before reading and treats any content as a failed validation.
   ''' </summary>
   Private xmlValidationErrors As String

   '-----------------------------------------------------------------------

   Private Sub Class_Initialize_Renamed()
      ' A new parameter set gets a default "FileMask" from the UI strings. The name map is built
      ' once per instance, and every export reuses it.
      mProperties = CreateParams6()
      set_ParamsValue(mProperties, New String() {"FileMask"}, UIStrings.SStr(UIStrings.safStrings.str_AllFilesMask, ""))
      InitializeXMLFieldCollection()
   End Sub
   Public Sub New()
      MyBase.New()
      Class_Initialize_Renamed()
   End Sub
   ''' <summary>
   ''' Drops only the parameter reference. domOB and the record set are released by ExportData's own
   ''' cleanup.
   ''' </summary>
   Private Sub Class_Terminate_Renamed()
      mProperties = Nothing
   End Sub
   '-----------------------------------------------------------------------

   Private WriteOnly Property ISAFImportExportNET_Callback() As SAFTypeLib.ISAFCallback Implements Mellaria.SAF.SAFPluginNET.ISAFImportExportNET.Callback
      Set(ByVal Value As SAFTypeLib.ISAFCallback)
         ' Held for the whole life of the instance. ExportData checks it for Nothing before its
         ' notifications and before choosing between message boxes and the "Error" entry.
         mCallback = Value
      End Set
   End Property

   ''' <summary>
   ''' ExportData writes "Refresh" and "Error" into whatever object is held here at call time, so
   ''' setting this before an export decides where the host finds those entries.
   ''' </summary>
   Private Property ISAFImportExportNET_Properties() As SAFTypeLib.ISAFParams Implements Mellaria.SAF.SAFPluginNET.ISAFImportExportNET.Properties
      Get
         ISAFImportExportNET_Properties = mProperties
      End Get
      Set(ByVal Value As SAFTypeLib.ISAFParams)
         mProperties = Value
      End Set
   End Property

   ''' <summary>
   ''' Shows no options and accepts every call, so the host goes straight on to ExportData.
   ''' </summary>
   Private Function ISAFImportExportNET_SetOptions(ByVal SAFObject As SAFTypeLib.ISAFObject, ByVal Selection As Object) As Boolean Implements Mellaria.SAF.SAFPluginNET.ISAFImportExportNET.SetOptions
      Return True

   End Function

   ''' <summary>
   ''' Builds the XML for the first selected document in a fixed order: head, INF1 annex, annexes 1
   ''' and 2, then annexes 3 to 6, and annex 7 only when it has a header row. Elements are only
   ''' appended, so the order of these blocks is their order in the file. Every exit, with or
   ''' without an error, passes through lExitFunc to the cleanup, which reports the result. No
   ''' return value is assigned, so the host receives Nothing and learns the outcome from messages
   ''' or from the "Error" entry.
   ''' </summary>
   Private Function ISAFImportExportNET_ExportData(ByVal SAFObject As SAFTypeLib.ISAFObject, ByVal Selection As Object, ByVal FileName As String) As Object Implements Mellaria.SAF.SAFPluginNET.ISAFImportExportNET.ExportData
      Dim docID As Integer
      Dim x As Integer
      Dim lineFields() As String
      Dim lHasRecords As Boolean
      Dim NodeRoot As System.Xml.XmlElement
      Dim NodeMvtList As System.Xml.XmlElement
      Dim NodeRow As System.Xml.XmlElement
      Dim NodeMvt As System.Xml.XmlElement

      Dim xmlRdr As XmlReader
      Dim xmlRdrSettings As XmlReaderSettings
      Dim sFile As String
      Dim tSR As System.IO.StreamReader
      Dim fileLines() As String
      Dim fileText As String
      Dim dateFrom As Date
      Dim fieldName As String
      Dim tsdWriter As System.IO.StreamWriter
      Dim x2 As Integer
      Dim x3 As Integer
      Dim tsdLine As String
      Dim openPersonCode As String
      Dim listType As String
      Dim annexID As Integer
      Dim oCol As SAFTypeLib.ISAFField
      Dim oFlds As SAFTypeLib.ISAFFields

      Dim tsdText As String = ""
      Dim tsdPath As String


      ' Any runtime error from here on jumps to lExitFunc. The cleanup then shows mErrText
      ' together with the error's description.
      On Error GoTo lExitFunc
      mErrText = UIStrings.SStr(UIStrings.safStrings.str_ExpDataError)

      mSAFConnect = SAFObject.SAFConnect
      ' The mode comes from a per-user option and defaults to "TSDStandard". Only "TSDGroup" and
      ' "TSDPersons" change the flow, and any other value runs the plain XML export.
      Dim ExportType As String = mSAFConnect.GetUserOption(mSAFConnect.UserID, "Wages", "TSDExportType", "TSDStandard", False)

      Dim tWhere As String = ""
      ' The selection decides the filter tWhere, which the head query, the merge inserts and the
      ' cleanup deletes all use. A selection that is Nothing, or that is neither an array nor
      ' numeric, leaves tWhere empty.
      If Not IsNothing(Selection) Then
         If IsArray(Selection) Then
            For x = LBound(Selection) To UBound(Selection)
               ' Each ID goes through SqlNumber, so a value that does not parse as an invariant
               ' number becomes NULL. Example: {5, "x", 9} gives ",5,NULL,9", which becomes "T.ID
               ' in (5,NULL,9)" and matches only documents 5 and 9.
               tWhere = tWhere & "," & SqlNumber(CStr(Selection.GetValue(x)))
            Next
            ' After the loop, x is one past UBound. For a zero-based array with one element, x
            ' ends at 1, so a single selected document also sets "Refresh" to "RefreshCurrent", as
            ' the numeric case does.
            If x = 1 Then
               set_ParamsValue(mProperties, New String() {"Refresh"}, "RefreshCurrent")
            End If
            ' Mid from position 2 drops the leading comma that the loop added before the first ID.
            tWhere = "T.ID in (" & Mid(tWhere, 2) & ")"
         ElseIf IsNumeric(Selection) Then

            tWhere = "T.ID=" & Selection
            set_ParamsValue(mProperties, New String() {"Refresh"}, "RefreshCurrent")
         End If
      End If
      ' Without a filter the export stops here with the generic error text. The group delete in
      ' cleanup is skipped because tWhere is empty.
      If tWhere = "" Then GoTo lExitFunc

      If Not (mCallback Is Nothing) Then
         ' The host gets a timer notification and 10 percent progress. This method sends no later
         ' progress value; cleanup only resets the status text.
         mCallback.Notify(123, SAFTypeLib.enuSAFNotifies.nfn_VB6Timer, Nothing, 1)
         mCallback.Notify(123, SAFTypeLib.enuSAFNotifies.nfn_Progress_Percent, Nothing, 10)
      End If
      '-------

      If ExportType = "TSDGroup" Then
         ' Group mode reads the folder from the "TSDFolder" user option. A folder that does not
         ' exist shows a message and then ends through lExitFunc, where the generic error text is
         ' reported as well.
         tsdPath = mSAFConnect.GetUserOption(mSAFConnect.UserID, "Wages", "TSDFolder", "", False)
         If Not System.IO.Directory.Exists(tsdPath) Then
            mCallback.MsgBox(1, UIStrings.SStr(UIStrings.safStrings.msg_FolderNotFound), SAFTypeLib.SAFMsgBoxStyle.vbOKOnly + SAFTypeLib.SAFMsgBoxStyle.vbExclamation)
            GoTo lExitFunc
         Else
            ' Only file names ending in ".tsd" are read, and under Option Compare Text this test
            ' ignores case. The ".tsd.old" copies made below end in ".old", so they are not picked
            ' up.
            For Each sFile In System.IO.Directory.GetFiles(tsdPath)
               If Microsoft.VisualBasic.Right(sFile, 4) = ".tsd" Then
                  tSR = New System.IO.StreamReader(sFile, True)
                  fileText = tSR.ReadToEnd
                  ' Lines are split on CRLF only. Each line is trimmed, and lines that do not
                  ' start with "#" are skipped, as are tagged lines other than "#L1" and "#L2".
                  fileLines = Split(fileText, vbCrLf)
                  For x2 = 0 To UBound(fileLines)
                     tsdLine = Trim(fileLines(x2))
                     If Left(tsdLine, 1) = "#" Then
                        lineFields = Split(tsdLine, vbTab)
                        ' An "#L1" line needs at least 21 tab-separated fields: the tag plus
                        ' lineFields(1) to lineFields(20). An "#L2" line needs at least 19. A shorter line
                        ' raises an error that ends the export through lExitFunc. The tag
                        ' comparison ignores case.
                        If lineFields(0) = "#L1" Then

                           ' Each "#L1" line is inserted once for every document that tWhere
                           ' matches, because its values are selected together with T.ID from
                           ' WPTSD_15. IDWRPerson is not set by this insert, and the head totals
                           ' and the cleanup delete pick rows where it is null. Texts go through
                           ' SqlText and numbers through SqlNumber, so "12.5" is stored as 12.5,
                           ' while "12,5" fails the invariant parse and is stored as NULL.
                           mSAFConnect.ExecuteSQL("insert into WPTSDL1_15 (IDWPTSD_15, c1000, c1010, c1020, c1030_Summa, c1040" & vbCrLf &
                                                  "   , c1050, c1060_Smvm, c1070_TvpVah, c1080_KuumVah, c1090_KuumSuur" & vbCrLf &
                                                  "   , c1100_Sm, c1110_Kp, c1120_Tkvm, c1130_Tk, c1140_Ttk" & vbCrLf &
                                                  "   , c1160_610, c1160_620, c1160_630, c1160_640, c1170_Tm)" & vbCrLf &
                                                  "select T.ID, N'" & SqlText(lineFields(1)) & "', N'" & SqlText(lineFields(2)) & "', N'" & SqlText(lineFields(3)) & "', " & SqlNumber(lineFields(4)) & ", " & SqlNumber(lineFields(5)) & vbCrLf &
                                                  "   , N'" & SqlText(lineFields(6)) & "', " & SqlNumber(lineFields(7)) & ", " & SqlNumber(lineFields(8)) & ", " & SqlNumber(lineFields(9)) & ", " & SqlNumber(lineFields(10)) & vbCrLf &
                                                  "   , " & SqlNumber(lineFields(11)) & ", " & SqlNumber(lineFields(12)) & ", " & SqlNumber(lineFields(13)) & ", " & SqlNumber(lineFields(14)) & ", " & SqlNumber(lineFields(15)) & vbCrLf &
                                                  "   , " & SqlNumber(lineFields(16)) & ", " & SqlNumber(lineFields(17)) & ", " & SqlNumber(lineFields(18)) & ", " & SqlNumber(lineFields(19)) & ", " & SqlNumber(lineFields(20)) & vbCrLf &
                                                  "from WPTSD_15 T with (nolock)" & vbCrLf &
                                                  "where " & tWhere, SAFTypeLib.SQLExecuteEnum.ecPost)

                        ElseIf lineFields(0) = "#L2" Then
                           ' Same pattern for "#L2" lines into WPTSDL2_15, with 18 values. Fields
                           ' 1 to 4 and field 7 are text, and the rest are numbers passed through
                           ' SqlNumber.
                           mSAFConnect.ExecuteSQL("insert into WPTSDL2_15 (IDWPTSD_15, c2000, c2010, c2020, c2030, c2040_Summa" & vbCrLf &
                                                  "   , c2050, c2060, c2070_Smvm, c2080_TvpVah, c2090_KuumVah" & vbCrLf &
                                                  "   , c2100_KuumSuur, c2110_Sm, c2120_Tkvm, c2130_Tk, c2140_Ttk" & vbCrLf &
                                                  "   , c2150_Tmvm, c2160_TmMaar, c2170_Tm)" & vbCrLf &
                                                  "select T.ID, N'" & SqlText(lineFields(1)) & "', N'" & SqlText(lineFields(2)) & "', N'" & SqlText(lineFields(3)) & "', N'" & SqlText(lineFields(4)) & "', " & SqlNumber(lineFields(5)) & vbCrLf &
                                                  "   , " & SqlNumber(lineFields(6)) & ", N'" & SqlText(lineFields(7)) & "', " & SqlNumber(lineFields(8)) & ", " & SqlNumber(lineFields(9)) & ", " & SqlNumber(lineFields(10)) & vbCrLf &
                                                  "   , " & SqlNumber(lineFields(11)) & ", " & SqlNumber(lineFields(12)) & ", " & SqlNumber(lineFields(13)) & ", " & SqlNumber(lineFields(14)) & ", " & SqlNumber(lineFields(15)) & vbCrLf &
                                                  "   , " & SqlNumber(lineFields(16)) & ", " & SqlNumber(lineFields(17)) & ", " & SqlNumber(lineFields(18)) & vbCrLf &
                                                  "from WPTSD_15 T with (nolock)" & vbCrLf &
                                                  "where " & tWhere, SAFTypeLib.SQLExecuteEnum.ecPost)
                        End If

                     End If

                  Next
                  ' The reader is closed before the copy so that this method no longer holds the
                  ' file open.
                  tSR.Close()
                  ' The source file is copied, not moved, so it stays in the folder and is read
                  ' again on the next group export. An existing ".old" file is overwritten.
                  System.IO.File.Copy(sFile, sFile & ".old", True)
               End If
            Next
         End If

      End If



      ' A new document is made for each export. PreserveWhitespace keeps the CRLF-and-tab text
      ' nodes added by the helpers, so Save writes that indentation as built.
      domOB = New XmlDocument
      domOB.PreserveWhitespace = True
      ' The processing instruction supplies the XML declaration, ahead of the root element.
      domOB.AppendChild(domOB.CreateProcessingInstruction("xml", "version='1.0' encoding='UTF-8'"))


      'Head
      mSAFObj = mSAFConnect.Parent.InitObject("select T.ID, T.DocDate" & vbCrLf &
                                              "   , (select RegNo from GRCompany with (nolock) where ID=" & CInt(mSAFConnect.GetOption(0, "Owner", "GRCompany", 0, False)) & ") as RegNo" & vbCrLf &
                                              "   , T.c110_Tm+isnull(L1.c1250,0)+isnull(L2.c2250,0) as c110_Tm" & vbCrLf &
                                              "   , T.c114_TmEj" & vbCrLf &
                                              "   , T.c115_Sm+isnull(L1.c1210,0)+isnull(L2.c2210,0) as c115_Sm" & vbCrLf &
                                              "   , T.c116_Tk+isnull(L1.c1230,0)+isnull(L1.c1240,0)+isnull(L2.c2220,0)+isnull(L2.c2230,0) as c116_Tk" & vbCrLf &
                                              "   , T.c117_Kp+isnull(L1.c1220,0) as c117_Kp" & vbCrLf &
                                              "from WPTSD_15 T with (nolock)" & vbCrLf &
                                              "   left join (select IDWPTSD_15, sum(c1100_Sm) as c1210, sum(c1110_Kp) as c1220, sum(c1130_Tk) as c1230, sum(c1140_Ttk) as c1240, sum(c1170_Tm) as c1250" & vbCrLf &
                                              "           from WPTSDL1_15 with (nolock)" & vbCrLf &
                                              "           where IDWRPerson is null and isnull(c1000,N'')<>N''" & vbCrLf &
                                              "           group by IDWPTSD_15) L1 on T.ID=L1.IDWPTSD_15" & vbCrLf &
                                              "   left join (select IDWPTSD_15, sum(c2110_Sm) as c2210, sum(c2130_Tk) as c2220, sum(c2140_Ttk) as c2230, sum(c2170_Tm) as c2250" & vbCrLf &
                                              "           from WPTSDL2_15 with (nolock)" & vbCrLf &
                                              "           where IDWRPerson is null and isnull(c2000,N'')<>N''" & vbCrLf &
                                              "           group by IDWPTSD_15) L2 on T.ID=L2.IDWPTSD_15" & vbCrLf &
                                              "where " & tWhere, , , , SAFTypeLib.SAFRecordSetType.rsSnapshot Or SAFTypeLib.SAFRecordSetType.rsForwardOnly)

      ' The root has no namespace. The head and annex elements below are appended to it in the
      ' order the code runs.
      NodeRoot = domOB.CreateElement("tsd_vorm")
      domOB.AppendChild(NodeRoot)

      With mSAFObj
         ' Without a head row, the export stops with the generic error text. When several
         ' documents were selected, only the first returned row is exported, and its ID (docID)
         ' drives every annex query below.
         If .EOF Then GoTo lExitFunc
         ' docID selects the rows of annexes 1 and 2, annex 4 and annex 5, and the header rows of
         ' annexes 3, 6 and 7. DocDate gives the year and month used by the INF1 annex and by
         ' parts 3 and 4 of annex 7.
         docID = .Field("ID")
         dateFrom = .Field("DocDate")
         ' RegNo comes from the company whose ID is held in the "Owner" option for GRCompany. CInt
         ' turns that option into the number placed in the subquery.
         AddDOMElement(NodeRoot, "regKood", .Field("RegNo"), 2)
         AddDOMElement(NodeRoot, "c108_Aasta", Year(dateFrom), 2)
         AddDOMElement(NodeRoot, "c109_Kuu", Month(dateFrom), 2)
         AddDOMElement(NodeRoot, "laadimisViis", "P", 2)
         AddDOMElement(NodeRoot, "vorm", "TSD", 2)
         ' The five totals come from the head query, which adds the sums of merged rows
         ' (IDWRPerson null and a non-empty code) from annexes 1 and 2. Example: T.c115_Sm 100, an
         ' annex 1 c1100_Sm sum of 20 and an annex 2 c2110_Sm sum of 5 give c115_Sm 125.
         ' ForceNumericValue writes a zero total as "0" instead of an empty element.
         AddDOMElement(NodeRoot, "c110_Tm", .Field("c110_Tm"), 2, True)
         AddDOMElement(NodeRoot, "c114_TmEj", .Field("c114_TmEj"), 2, True)
         AddDOMElement(NodeRoot, "c115_Sm", .Field("c115_Sm"), 2, True)
         AddDOMElement(NodeRoot, "c116_Tk", .Field("c116_Tk"), 2, True)
         AddDOMElement(NodeRoot, "c117_Kp", .Field("c117_Kp"), 2, True)
         ' c118 is the sum of the five totals as Decimal, so AddDOMElement formats it with two
         ' decimals. For example, 10 + 0 + 125 + 30 + 5 gives "170.00".
         AddDOMElement(NodeRoot, "c118_KohustKokku", CDec(.Field("c110_Tm")) + CDec(.Field("c114_TmEj")) + CDec(.Field("c115_Sm")) + CDec(.Field("c116_Tk")) + CDec(.Field("c117_Kp")), 2, True)
      End With
      mSAFObj = Nothing

      '=== LISA 1 ================================================================================================
      '***************************************************************************************************************
      Dim NodeAnnex As System.Xml.XmlElement
      Dim NodeIsikList As System.Xml.XmlElement
      Dim NodeList As System.Xml.XmlElement

      Dim NodeIsik As System.Xml.XmlElement

      ' NodeAnnex is reused for every annex. StartDOMElement points it at the new element, and
      ' EndDOMElement sets it back to Nothing.
      StartDOMElement(NodeAnnex, NodeRoot, "tsd_Inf1_0", 1)

      ' INF1 rows are picked by the year and month of DocDate, not by docID. Rows are grouped by
      ' their identifying and text columns, and V8 and V9 are summed. c13080 is sum(V9)/sum(V8)
      ' over the whole A.ID, rounded to seven places, or 0 when sum(V8) is 0. Totals of 200 and 50
      ' give 0.25.
      mSAFObj = mSAFConnect.Parent.InitObject("select A.ID" & vbCrLf &
                                              "   , isnull(C.RegNo,E.IdentityCode) as c13000_EstRegkood" & vbCrLf &
                                              "   , B.c13010_ValisRegkood" & vbCrLf &
                                              "   , isnull(C.Name,ltrim(E.FirstName+N' '+E.SurName)) as c13020_Nimi" & vbCrLf &
                                              "   , left(B.V3,2) as c13030_RiikKood" & vbCrLf &
                                              "   , B.c13040_ValisAadress" & vbCrLf &
                                              "   , left(B.V7,25) as c13050_VmValiKood" & vbCrLf &
                                              "   , sum(B.V8) as c13060_VmSumma" & vbCrLf &
                                              "   , sum(B.V9) as c13070_VmMaksustSumma" & vbCrLf &
                                              "   , isnull((select round(sum(X.V9)/nullif(sum(X.V8),0),7) from WPTaxRetINF1Row_09 X with (nolock) where A.ID=X.IDWPTaxRetINF1_09),0) as c13080_Osatahtsus" & vbCrLf &
                                              "from WPTaxRetINF1_09 A with (nolock)" & vbCrLf &
                                              "   inner join WPTaxRetINF1Row_09 B with (nolock) on A.ID=B.IDWPTaxRetINF1_09" & vbCrLf &
                                              "   left join GRCompany C with (nolock) on C.ID=B.IDGRCompany" & vbCrLf &
                                              "   left join WRPerson P with (nolock) on P.ID=B.IDWRPerson" & vbCrLf &
                                              "   left join EREmployee E with (nolock) on E.ID=P.IDEREmployee" & vbCrLf &
                                              "where A.YearNum=" & Year(dateFrom) & " and A.MonthNum=" & Month(dateFrom) & vbCrLf &
                                              "group by A.ID, isnull(C.RegNo,E.IdentityCode), B.c13010_ValisRegkood, isnull(C.Name,ltrim(E.FirstName+N' '+E.SurName)), left(B.V3,2), B.c13040_ValisAadress, left(B.V7,25)")
      With mSAFObj
         If Not .EOF Then
            ' The share is written once, from the first row, as text with seven decimals. Replace
            ' turns a locale decimal comma into a dot, so 0.25 becomes "0.2500000". Because
            ' Vb6Format returns text, AddDOMElement passes it through unchanged.
            AddDOMElement(NodeAnnex, "c13080_Osatahtsus", Microsoft.VisualBasic.Replace(Vb6Format(.Field("c13080_Osatahtsus"), "0.0000000"), ",", "."), 2)
            ' The list element is created only when there are rows. Otherwise NodeIsikList stays
            ' Nothing, and the loop below does not run.
            StartDOMElement(NodeIsikList, NodeAnnex, "tsd_Inf1_1List", 2)

         End If
         ' NextRec at the end of each pass moves the record set forward. Without it the loop would
         ' never reach EOF.
         Do While Not .EOF


            StartDOMElement(NodeIsik, NodeIsikList, "tsd_Inf1_1", 3)
            oFlds = .Fields
            For Each oCol In oFlds
               fieldName = oCol.Name
               ' ID is skipped, and so is the share, which already went to the annex element.
               ' IsEmptyValue drops empty strings, "0" and numeric zeros, so the money flag only
               ' affects non-zero values here.
               If fieldName <> "ID" And fieldName <> "c13080_Osatahtsus" Then
                  If Not IsEmptyValue(.Field(fieldName)) Then
                     AddDOMElement(NodeIsik, fieldName, .Field(fieldName), 4, (oCol.FType = SAFTypeLib.SAFDataType.sdtMoney))
                  End If
               End If
            Next
            EndDOMElement(NodeIsik, 5)

            .NextRec()
         Loop
      End With
      mSAFObj = Nothing


      EndDOMElement(NodeAnnex, 1)

      '***************************************************************************************************************
      '-------------------------------------------------------------------------------------------------------------


      StartDOMElement(NodeAnnex, NodeRoot, "tsd_L1_0", 1)

      '=== LISA 1_A_0 ================================================================================================
      '***************************************************************************************************************

      Dim NodePerson As System.Xml.XmlElement
      Dim NodeVmList As System.Xml.XmlElement


      ' Must be empty before the loop so that the first row opens a person element.
      openPersonCode = ""
      ' Values from the linked person, employee and income code take priority over the values
      ' stored on the line, and an empty income code becomes "10". Rows without links, such as the
      ' merged group rows, keep their stored values.
      mSAFObj = mSAFConnect.Parent.InitObject("select isnull(E.IdentityCode,L.c1000) as c1000_Kood, isnull(ltrim(E.FirstName+N' '+E.SurName),c1010) as c1010_Nimi" & vbCrLf &
                                              "   , case when isnull(I.Code,L.c1020)=N'' then N'10' else isnull(I.Code,L.c1020) end as c1020_ValiKood, L.c1030_Summa" & vbCrLf &
                                              "   , L.c1040 as c1040_OtMaar" & vbCrLf &
                                              "   , isnull(P.CountryCode,L.c1050) as c1050_RiikKood" & vbCrLf &
                                              "   , L.c1060_Smvm, L.c1070_TvpVah, L.c1080_KuumVah, L.c1090_KuumSuur, L.c1100_Sm, L.c1110_Kp, L.c1120_Tkvm, L.c1130_Tk, L.c1140_Ttk" & vbCrLf &
                                              "   , L.c1160_610, L.c1160_620, L.c1160_630, L.c1160_640, L.c1170_Tm" & vbCrLf &
                                              "from WPTSDL1_15 L with (nolock)" & vbCrLf &
                                              "   left join WRPerson P with (nolock) on P.ID=L.IDWRPerson" & vbCrLf &
                                              "   left join EREmployee E with (nolock) on E.ID=P.IDEREmployee" & vbCrLf &
                                              "   left join WRIncome I with (nolock) on I.ID=L.IDWRIncome" & vbCrLf &
                                              "where L.IDWPTSD_15=" & docID & vbCrLf &
                                              "order by isnull(E.IdentityCode,L.c1000), isnull(I.Code,L.c1020)")
      With mSAFObj
         If Not .EOF Then
            StartDOMElement(NodeList, NodeAnnex, "aIsikList", 2)
         End If
         Do While Not .EOF
            ' A row without a person code ends the whole export. The message is built from two
            ' translated texts followed by the trimmed name.
            If Trim(.Field("c1000_Kood")) = "" Then
               mErrText = mSAFConnect.Parent.Translate("IdentityCode", SAFTypeLib.SAFLanguageEnum.lngdefault, SAFTypeLib.SAFLanguageEnum.lngCurrent) &
                          mSAFConnect.Parent.Translate("Err_MustHaveaValue", SAFTypeLib.SAFLanguageEnum.lngdefault, SAFTypeLib.SAFLanguageEnum.lngCurrent) &
                          ": " & Trim(.Field("c1010_Nimi"))
               GoTo lExitFunc
            End If
            ' Each row of the text file starts with "#L1", followed by the columns in query order.
            ' This is the layout the group merge reads back. The select list must stay in the same
            ' order as the insert into WPTSDL1_15: lineFields(1) is c1000 and lineFields(20) is c1170_Tm.
            tsdText = tsdText & "#L1"
            ' Rows arrive ordered by person code, so all rows of one person come together. openPersonCode
            ' holds the code of the person element that is open, and a new code closes it and
            ' opens the next. Under Option Compare Text, codes that differ only in case count as
            ' the same person.
            If openPersonCode <> .Field("c1000_Kood") Then
               If openPersonCode <> "" Then
                  EndDOMElement(NodeVmList, 4)
                  EndDOMElement(NodePerson, 3)
               End If
               ' Code and name are written once on the person element. Each row of that person
               ' then adds a tsd_L1_A_Vm element under vmList.
               StartDOMElement(NodePerson, NodeList, "tsd_L1_A_Isik", 3)
               AddDOMElement(NodePerson, "c1000_Kood", .Field("c1000_Kood"), 4)
               AddDOMElement(NodePerson, "c1010_Nimi", .Field("c1010_Nimi"), 4)
               StartDOMElement(NodeVmList, NodePerson, "vmList", 4)

               openPersonCode = .Field("c1000_Kood")
            End If

            StartDOMElement(NodeRow, NodeVmList, "tsd_L1_A_Vm", 5)

            oFlds = .Fields
            For Each oCol In oFlds
               fieldName = oCol.Name
               ' Columns kept for the row element must not be memo, must not start with "ID", must
               ' be longer than six characters, and must not be SYS_FLAGS, the code or the name
               ' (already on the person) or a C1160 column, which goes into mvtList below. Under
               ' Option Compare Text, the "C1160" test also matches "c1160_610".
               If Not oCol.FType = SAFTypeLib.SAFDataType.sdtMemo And Left(fieldName, 2) <> "ID" And Len(fieldName) > 6 And fieldName <> "SYS_FLAGS" And fieldName <> "c1000_Kood" And fieldName <> "c1010_Nimi" And Left(fieldName, 5) <> "C1160" Then

                  ' c1040_OtMaar is kept only when the income code is 10, 11, 12 or 13. The empty
                  ' branches fall through to the normal write. Any other code jumps to lExitNext,
                  ' which skips the XML element but still adds the value to the .tsd text.
                  If fieldName = "c1040_OtMaar" Then
                     If .Field("c1020_ValiKood") = "10" Then
                     ElseIf .Field("c1020_ValiKood") = "11" Then
                     ElseIf .Field("c1020_ValiKood") = "12" Then
                     ElseIf .Field("c1020_ValiKood") = "13" Then
                     Else
                        GoTo lExitNext
                     End If
                  End If
                  If fieldName = "c1050_RiikKood" Then
                     ' c1050_RiikKood is kept only for income codes in this comma-bounded list.
                     ' Wrapping the code in commas makes "19" match ",19,", while "1" or "21" find
                     ' nothing and the element is skipped.
                     If InStr(1, ",11,12,19,20,22,23,26,27,30,31,34,35,", "," & .Field("c1020_ValiKood") & ",") = 0 Then
                        GoTo lExitNext
                     End If
                  End If
                  ' Numeric-looking values, including strings such as "10", are dropped when zero.
                  ' c1040_OtMaar and c1030_Summa are the exception and are written even when zero.
                  ' With the force flag set, a zero number is written as "0".
                  If IsNumeric(.Field(fieldName)) Then
                     If .Field(fieldName) <> 0 Or fieldName = "c1040_OtMaar" Or fieldName = "c1030_Summa" Then
                        ' mXMLFields.Item returns the map's own spelling, so a column returned as
                        ' "C1030_SUMMA" still gives the element c1030_Summa. A name missing from
                        ' the map raises KeyNotFoundException and ends the export.
                        AddDOMElement(NodeRow, mXMLFields.Item(fieldName), .Field(fieldName), 6, (oCol.FType = SAFTypeLib.SAFDataType.sdtMoney Or fieldName = "c1040_OtMaar"))
                     End If
                  Else
                     If .Field(fieldName) <> "" Then
                        AddDOMElement(NodeRow, mXMLFields.Item(fieldName), .Field(fieldName), 6, (oCol.FType = SAFTypeLib.SAFDataType.sdtMoney Or fieldName = "c1040_OtMaar"))
                     End If
                  End If
               End If
lExitNext:
               ' For "TSDPersons", every column that passes the first part of the filter goes to
               ' the text line. This includes the code, the name and the four C1160 columns
               ' skipped above, giving the 20 fields the group merge reads. Text columns are
               ' written as they are. Other values have commas turned into dots so that SqlNumber
               ' can parse them on import; for example, 12,5 becomes 12.5.
               If ExportType = "TSDPersons" Then
                  If oCol.FType <> SAFTypeLib.SAFDataType.sdtMemo And Left(fieldName, 2) <> "ID" And Len(fieldName) > 6 And fieldName <> "SYS_FLAGS" Then
                     tsdText = tsdText & vbTab & IIf(oCol.FType = SAFTypeLib.SAFDataType.sdtText, .Field(fieldName), Microsoft.VisualBasic.Replace(.Field(fieldName), ",", "."))
                  End If
               End If
            Next

            ' The mvtList element is built only when at least one of the four C1160 amounts is
            ' non-zero. The loop builds the column names from x3: x3 = 2 reads C1160_620 and
            ' writes c1150_TuliKood "620", with its amount forced numeric.
            If .Field("C1160_610") <> 0 Or .Field("C1160_620") <> 0 Or .Field("C1160_630") <> 0 Or .Field("C1160_640") <> 0 Then
               StartDOMElement(NodeMvtList, NodeRow, "mvtList", 6)
               For x3 = 1 To 4
                  If .Field("C1160_6" & x3 & "0") <> 0 Then
                     StartDOMElement(NodeMvt, NodeMvtList, "tsd_L1_A_Mvt", 7)
                     AddDOMElement(NodeMvt, "c1150_TuliKood", "6" & x3 & "0", 8)
                     AddDOMElement(NodeMvt, "c1160_Summa", .Field("C1160_6" & x3 & "0"), 8, True)
                     EndDOMElement(NodeMvt, 7)
                  End If
               Next x3
               EndDOMElement(NodeMvtList, 6)
            End If

            EndDOMElement(NodeRow, 5)
            ' Each database row ends one text line, so the .tsd text holds one "#L1" line per row.
            tsdText = tsdText & vbCrLf
            .NextRec()
         Loop
      End With
      mSAFObj = Nothing


      ' The last person and the list are closed here. openPersonCode is empty only when there were no
      ' rows, and in that case the list was never opened.
      If openPersonCode <> "" Then
         EndDOMElement(NodeVmList, 4)
         EndDOMElement(NodePerson, 3)
         EndDOMElement(NodeList, 2)

      End If

      EndDOMElement(NodeAnnex, 1)
      '***************************************************************************************************************
      '-------------------------------------------------------------------------------------------------------------

      StartDOMElement(NodeAnnex, NodeRoot, "tsd_L2_0", 1)
      ' Reset so that the first annex 2 row opens a new person, even when annex 1 left a code
      ' here.
      openPersonCode = ""
      ' As in annex 1, linked person data wins over the stored line values. This applies to the
      ' code, name, country, workload and residence-permit country. An empty code from WROECD or
      ' from the line becomes "120".
      mSAFObj = mSAFConnect.Parent.InitObject("select isnull(E.IdentityCode,L.c2000) as c2000_Kood, isnull(ltrim(E.FirstName+N' '+E.SurName),L.c2010) as c2010_Nimi" & vbCrLf &
                                              "   , isnull(P.CountryCode,L.c2020) as c2020_RiikKood, case when isnull(O.Code,L.c2030)=N'' then N'120' else isnull(O.Code,L.c2030) end as c2030_ValiKood" & vbCrLf &
                                              "   , L.c2040_Summa, isnull(P.WorkLoad,L.c2050) as c2050_OtMaar, isnull(P.ResidencePermitCntr,L.c2060) as c2060_RiikKood, L.c2070_Smvm" & vbCrLf &
                                              "   , L.c2080_TvpVah, L.c2090_KuumVah, L.c2100_KuumSuur, L.c2110_Sm, L.c2120_Tkvm, L.c2130_Tk, L.c2140_Ttk, L.c2150_Tmvm, L.c2160_TmMaar, L.c2170_Tm" & vbCrLf &
                                              "from WPTSDL2_15 L with (nolock)" & vbCrLf &
                                              "   left join WRPerson P with (nolock) on P.ID=L.IDWRPerson" & vbCrLf &
                                              "   left join EREmployee E with (nolock) on E.ID=P.IDEREmployee" & vbCrLf &
                                              "   left join WROECD O with (nolock) on O.ID=L.IDWROECD" & vbCrLf &
                                              "where L.IDWPTSD_15=" & docID & vbCrLf &
                                              "order by isnull(E.IdentityCode,L.c2000), isnull(O.Code,L.c2030)")

      With mSAFObj
         If Not .EOF Then
            StartDOMElement(NodeList, NodeAnnex, "aIsikList", 2)
         End If
         Do While Not .EOF
            ' "#L2" rows follow the same rule as annex 1. The query order must match the insert
            ' into WPTSDL2_15, from lineFields(1) = c2000 to lineFields(18) = c2170_Tm.
            tsdText = tsdText & "#L2"
            If openPersonCode <> .Field("c2000_Kood") Then
               If openPersonCode <> "" Then
                  EndDOMElement(NodeVmList, 4)
                  EndDOMElement(NodePerson, 3)
               End If
               StartDOMElement(NodePerson, NodeList, "tsd_L2_A_Isik", 3)
               AddDOMElement(NodePerson, "c2000_Kood", .Field("c2000_Kood"), 4)
               AddDOMElement(NodePerson, "c2010_Nimi", .Field("c2010_Nimi"), 4)
               StartDOMElement(NodeVmList, NodePerson, "vmList", 4)

               openPersonCode = .Field("c2000_Kood")
            End If

            StartDOMElement(NodeRow, NodeVmList, "tsd_L2_A_Vm", 5)

            oFlds = .Fields
            For Each oCol In oFlds
               fieldName = oCol.Name
               ' Unlike annex 1, there are no per-code rules here. Every remaining column is
               ' written unless IsEmptyValue finds it empty, so zero amounts and "0" strings are
               ' left out.
               If Not oCol.FType = SAFTypeLib.SAFDataType.sdtMemo And Left(fieldName, 2) <> "ID" And Len(fieldName) > 6 And fieldName <> "SYS_FLAGS" And Not fieldName = "c2000_Kood" And Not fieldName = "c2010_Nimi" Then
                  If Not IsEmptyValue(.Field(fieldName)) Then
                     AddDOMElement(NodeRow, mXMLFields.Item(fieldName), .Field(fieldName), 6, (oCol.FType = SAFTypeLib.SAFDataType.sdtMoney))
                  End If
               End If
               ' The text line takes all 18 columns in query order, including the code and the
               ' name, which matches the "#L2" insert.
               If ExportType = "TSDPersons" Then
                  If Not oCol.FType = SAFTypeLib.SAFDataType.sdtMemo And Left(fieldName, 2) <> "ID" And Len(fieldName) > 6 And fieldName <> "SYS_FLAGS" Then
                     tsdText = tsdText & vbTab & IIf(oCol.FType = SAFTypeLib.SAFDataType.sdtText, .Field(fieldName), Microsoft.VisualBasic.Replace(.Field(fieldName), ",", "."))
                  End If
               End If
            Next
            EndDOMElement(NodeRow, 5)
            tsdText = tsdText & vbCrLf
            .NextRec()
         Loop
      End With
      mSAFObj = Nothing

      If openPersonCode <> "" Then
         EndDOMElement(NodeVmList, 4)
         EndDOMElement(NodePerson, 3)
         EndDOMElement(NodeList, 2)

      End If

      EndDOMElement(NodeAnnex, 1)

      ' In "TSDPersons" mode the XML stops after annex 2 and is neither saved nor validated.
      ' Control goes to the text-file step with mErrText still holding the generic error text.
      If ExportType = "TSDPersons" Then GoTo lExitXML


      ' The elements for annexes 3 to 6 are written even when their tables have no rows.
      StartDOMElement(NodeAnnex, NodeRoot, "tsd_L3_0", 1)

      ' Only one header row is read. Its ID goes to annexID and selects the annex 3 child rows.
      ' Without a header row, annexID keeps its default 0.
      mSAFObj = mSAFConnect.Parent.InitObject("select top 1 L.* from WPTSDL3_15 L with (nolock) where L.IDWPTSD_15=" & docID, , , , SAFTypeLib.SAFRecordSetType.rsSnapshot)
      With mSAFObj
         If Not .EOF Then
            ' annexID carries the annex 3 header ID into the two child queries that follow.
            annexID = .Field("ID")
            Dim fld As SAFTypeLib.ISAFField
            For Each fld In .Fields
               fieldName = fld.Name
               ' Header columns other than those starting with "ID" and SYS_FLAGS go straight
               ' under the annex element at depth 2, in table column order.
               If Left(fieldName, 2) <> "ID" And fieldName <> "SYS_FLAGS" Then
                  If Not IsEmptyValue(.Field(fieldName)) Then
                     AddDOMElement(NodeAnnex, mXMLFields.Item(fieldName), .Field(fieldName), 2, (fld.FType = SAFTypeLib.SAFDataType.sdtMoney))
                  End If
               End If
            Next
         End If
      End With
      mSAFObj = Nothing

      '-----------------------------------------------------

      '=== LISA 3_0 ================================================================================================ -----------------------------------------------------
      mSAFObj = mSAFConnect.Parent.InitObject("select L.ID, C.RegNo as c3030_KoodE, L.c3040_KoodR, C.Name as c3050_Nimi, left(C.Country,2) as c3060_RiikKood, L.c3070_Kpv" & vbCrLf &
                                              "   , I.Code as c3080_TuliKood, L.c3090_DSo, L.c3100_OvSo, L.c3110_VM, L.c3120_Tulu, L.c3130_KpTm, L.c3140_KinnitusTun, L.c3150_TmMm, L.c3160_Vs, L.c3170_Nt" & vbCrLf &
                                              "from WPTSDL3_2_15 L with (nolock)" & vbCrLf &
                                              "   inner join GRCompany C with (nolock) on C.ID=L.IDGRCompany" & vbCrLf &
                                              "   inner join WRIncome I with (nolock) on I.ID=L.IDWRIncome" & vbCrLf &
                                              "where L.IDWPTSDL3_15=" & annexID & vbCrLf &
                                              "order by L.ID")
      ' The child query uses inner joins to GRCompany and WRIncome, so a row missing either link
      ' is not exported. Without a header, the filter uses annexID 0.
      With mSAFObj
         If Not .EOF Then
            StartDOMElement(NodeList, NodeAnnex, "tsd_L3_2_TomavaList", 2)
         End If
         Do While Not .EOF
            StartDOMElement(NodeRow, NodeList, "tsd_L3_2_Tomava", 3)
            Dim fld As SAFTypeLib.ISAFField
            For Each fld In .Fields
               fieldName = fld.Name
               If Left(fieldName, 2) <> "ID" And fieldName <> "SYS_FLAGS" Then
                  If Not IsEmptyValue(.Field(fieldName)) Then
                     AddDOMElement(NodeRow, mXMLFields.Item(fieldName), .Field(fieldName), 4, (fld.FType = SAFTypeLib.SAFDataType.sdtMoney))
                  End If
               End If
            Next
            EndDOMElement(NodeRow, 3)
            .NextRec()
         Loop
         ' The list is closed only when RecordCount reports rows.
         If mSAFObj.RecordCount > 0 Then
            EndDOMElement(NodeList, 2)
         End If
      End With
      mSAFObj = Nothing
      '=== LISA 3 3_4 ================================================================================================ -----------------------------------------------------

      mSAFObj = mSAFConnect.Parent.InitObject("select L.Type, C.RegNo, C.Name, L.c3x03_Kpv, L.c3x04" & vbCrLf &
                                              "from WPTSDL3_3_15 L with (nolock)" & vbCrLf &
                                              "   inner join GRCompany C with (nolock) on C.ID=L.IDGRCompany" & vbCrLf &
                                              "where L.IDWPTSDL3_15=" & annexID & vbCrLf &
                                              "order by L.Type")
      ' Each row adds one element named after its Type. Types A, B and C get four fields, and any
      ' other Type gets an empty element. Type becomes part of element names, so it must form a
      ' valid XML name; otherwise CreateElement raises an error that ends the export.
      With mSAFObj
         Do While Not .EOF
            ' listType starts as Nothing, which compares equal to "" here, so the first row always
            ' opens a list. Rows come ordered by Type, so each Type gets one list. For example,
            ' Type "B" gives tsd_L3_4_BList with tsd_L3_4_B rows holding c3501 to c3504.
            If listType <> .Field("Type") Then
               If listType <> "" Then EndDOMElement(NodeList, 2)
               listType = .Field("Type")
               StartDOMElement(NodeList, NodeAnnex, "tsd_L3_4_" & listType & "List", 2)
            End If
            StartDOMElement(NodeRow, NodeList, "tsd_L3_4_" & listType, 3)
            If listType = "A" Then
               AddDOMElement(NodeRow, "c3401_Kood", .Field("RegNo"), 4)
               AddDOMElement(NodeRow, "c3402_Nimi", .Field("Name"), 4)
               AddDOMElement(NodeRow, "c3403_Kpv", .Field("c3x03_Kpv"), 4)
               ' The value counts as money only if the c3x04 column has the money type. Otherwise
               ' a zero value becomes an empty element.
               AddDOMElement(NodeRow, "c3404_YV", .Field("c3x04"), 4, (.Fields("c3x04").FType = SAFTypeLib.SAFDataType.sdtMoney))
            ElseIf listType = "B" Then
               AddDOMElement(NodeRow, "c3501_Kood", .Field("RegNo"), 4)
               AddDOMElement(NodeRow, "c3502_Nimi", .Field("Name"), 4)
               AddDOMElement(NodeRow, "c3503_Kpv", .Field("c3x03_Kpv"), 4)
               AddDOMElement(NodeRow, "c3504_YM", .Field("c3x04"), 4, (.Fields("c3x04").FType = SAFTypeLib.SAFDataType.sdtMoney))
            ElseIf listType = "C" Then
               AddDOMElement(NodeRow, "c3601_Kood", .Field("RegNo"), 4)
               AddDOMElement(NodeRow, "c3602_Nimi", .Field("Name"), 4)
               AddDOMElement(NodeRow, "c3603_Kpv", .Field("c3x03_Kpv"), 4)
               AddDOMElement(NodeRow, "c3604_YVm", .Field("c3x04"), 4, (.Fields("c3x04").FType = SAFTypeLib.SAFDataType.sdtMoney))
            End If
            EndDOMElement(NodeRow, 3)
            .NextRec()
         Loop
      End With
      mSAFObj = Nothing
      ' Closes the last Type list. listType stays empty when there were no rows, and in that case
      ' no list was opened.
      If listType <> "" Then
         EndDOMElement(NodeList, 2)
      End If
      EndDOMElement(NodeAnnex, 1)
      '=== LISA 4 ================================================================================================ -----------------------------------------------------
      StartDOMElement(NodeAnnex, NodeRoot, "tsd_L4_0", 1)

      ' Each annex 4 row writes its columns directly under tsd_L4_0 with no row element, so two
      ' rows would repeat the same element names.
      mSAFObj = mSAFConnect.Parent.InitObject("select L.* from WPTSDL4_15 L with (nolock) where L.IDWPTSD_15=" & docID, , , , SAFTypeLib.SAFRecordSetType.rsSnapshot)
      With mSAFObj
         Do While Not .EOF
            Dim fld As SAFTypeLib.ISAFField
            For Each fld In .Fields
               fieldName = fld.Name
               If Left(fieldName, 2) <> "ID" And fieldName <> "SYS_FLAGS" Then
                  If Not IsEmptyValue(.Field(fieldName)) Then
                     AddDOMElement(NodeAnnex, mXMLFields.Item(fieldName), .Field(fieldName), 2, (fld.FType = SAFTypeLib.SAFDataType.sdtMoney))
                  End If
               End If
            Next
            .NextRec()
         Loop

      End With
      mSAFObj = Nothing
      '=== LISA 5 ================================================================================================ -----------------------------------------------------
      EndDOMElement(NodeAnnex, 1)
      StartDOMElement(NodeAnnex, NodeRoot, "tsd_L5_0", 1)

      ' Annex 5 is handled like annex 4, except that c5100_KyKuluKuu and c5010_IKiKuu are written
      ' even when empty. An empty number or string then gives an element with no text.
      mSAFObj = mSAFConnect.Parent.InitObject("select L.* from WPTSDL5_15 L with (nolock) where L.IDWPTSD_15=" & docID, , , , SAFTypeLib.SAFRecordSetType.rsSnapshot)
      With mSAFObj
         Do While Not .EOF
            Dim fld As SAFTypeLib.ISAFField
            For Each fld In .Fields
               fieldName = fld.Name
               If Left(fieldName, 2) <> "ID" And fieldName <> "SYS_FLAGS" Then
                  If IsEmptyValue(.Field(fieldName)) Then
                     ' Other empty columns jump to lExitV5, past the write.
                     If fieldName <> "c5100_KyKuluKuu" And fieldName <> "c5010_IKiKuu" Then GoTo lExitV5
                  End If
                  AddDOMElement(NodeAnnex, mXMLFields.Item(fieldName), .Field(fieldName), 2, (fld.FType = SAFTypeLib.SAFDataType.sdtMoney))
lExitV5:
               End If
            Next
            .NextRec()
         Loop

      End With
      mSAFObj = Nothing

      '=== LISA 6 ================================================================================================ -----------------------------------------------------
      EndDOMElement(NodeAnnex, 1)
      StartDOMElement(NodeAnnex, NodeRoot, "tsd_L6_0", 1)
      ' annexID is reset so that, without an annex 6 header, the child queries use ID 0 instead of the
      ' annex 3 header ID still held in annexID.
      annexID = 0

      ' Only the first annex 6 header is read. Its ID drives both child queries below.
      mSAFObj = mSAFConnect.Parent.InitObject("select top 1 L.* from WPTSDL6_15 L with (nolock) where L.IDWPTSD_15=" & docID, , , , SAFTypeLib.SAFRecordSetType.rsSnapshot)
      With mSAFObj
         If Not .EOF Then
            annexID = .Field("ID")
            Dim fld As SAFTypeLib.ISAFField
            For Each fld In .Fields
               fieldName = fld.Name
               If Left(fieldName, 2) <> "ID" And fieldName <> "SYS_FLAGS" Then
                  If Not IsEmptyValue(.Field(fieldName)) Then
                     AddDOMElement(NodeAnnex, mXMLFields.Item(fieldName), .Field(fieldName), 2, (fld.FType = SAFTypeLib.SAFDataType.sdtMoney))
                  End If
               End If
            Next
         End If
      End With
      mSAFObj = Nothing


      ' Part 1 rows are copied with every column except those starting with "ID" and SYS_FLAGS, in
      ' table order.
      mSAFObj = mSAFConnect.Parent.InitObject("select L.* from WPTSDL6_140_15 L with (nolock) where L.IDWPTSDL6_15=" & annexID, , , , SAFTypeLib.SAFRecordSetType.rsSnapshot)
      With mSAFObj
         If Not .EOF Then

            StartDOMElement(NodeList, NodeAnnex, "tsd_L6_1List", 2)
         End If
         Do While Not .EOF
            StartDOMElement(NodeRow, NodeList, "tsd_L6_1", 3)

            Dim fld As SAFTypeLib.ISAFField
            For Each fld In .Fields
               fieldName = fld.Name
               If Left(fieldName, 2) <> "ID" And fieldName <> "SYS_FLAGS" Then
                  If Not IsEmptyValue(.Field(fieldName)) Then
                     AddDOMElement(NodeRow, mXMLFields.Item(fieldName), .Field(fieldName), 4, (fld.FType = SAFTypeLib.SAFDataType.sdtMoney))
                  End If
               End If
            Next
            EndDOMElement(NodeRow, 3)
            .NextRec()
         Loop
         If mSAFObj.RecordCount > 0 Then
            EndDOMElement(NodeList, 2)
         End If
      End With
      mSAFObj = Nothing

      ' Part 2 rows take the code, the name and the first two characters of Country from
      ' GRCompany. Rows without a company are left out by the inner join.
      mSAFObj = mSAFConnect.Parent.InitObject("select L.ID, C.RegNo as c6200_Kood, C.Name as c6210_Nimi, left(C.Country,2) as c6220_RiikKood, L.c6230_MSumma" & vbCrLf &
                                              "from WPTSDL6_200_15 L with (nolock)" & vbCrLf &
                                              "   inner join GRCompany C with (nolock) on C.ID=L.IDGRCompany" & vbCrLf &
                                              "where L.IDWPTSDL6_15=" & annexID & vbCrLf &
                                              "order by L.ID")
      With mSAFObj
         If Not .EOF Then
            StartDOMElement(NodeList, NodeAnnex, "tsd_L6_2List", 2)
         End If
         Do While Not .EOF
            StartDOMElement(NodeRow, NodeList, "tsd_L6_2", 3)
            Dim fld As SAFTypeLib.ISAFField
            For Each fld In .Fields
               fieldName = fld.Name
               If Left(fieldName, 2) <> "ID" And fieldName <> "SYS_FLAGS" Then
                  If Not IsEmptyValue(.Field(fieldName)) Then
                     AddDOMElement(NodeRow, mXMLFields.Item(fieldName), .Field(fieldName), 4, (fld.FType = SAFTypeLib.SAFDataType.sdtMoney))
                  End If
               End If
            Next
            EndDOMElement(NodeRow, 3)
            .NextRec()
         Loop
         If mSAFObj.RecordCount > 0 Then
            EndDOMElement(NodeList, 2)
         End If
      End With
      mSAFObj = Nothing
      EndDOMElement(NodeAnnex, 1)

      ' Annex 7 is written only when a header row exists. annexID is reset before it is set from
      ' that header.
      mSAFObj = mSAFConnect.Parent.InitObject("select top 1 L.* from WPTSDL7_15 L with (nolock) where L.IDWPTSD_15=" & docID, , , , SAFTypeLib.SAFRecordSetType.rsSnapshot)
      If Not mSAFObj.EOF Then
         StartDOMElement(NodeAnnex, NodeRoot, "tsd_L7_0", 1)
         annexID = 0
         With mSAFObj
            If Not .EOF Then
               annexID = .Field("ID")
               Dim fld As SAFTypeLib.ISAFField
               For Each fld In .Fields
                  fieldName = fld.Name
                  If Left(fieldName, 2) <> "ID" And fieldName <> "SYS_FLAGS" Then
                     If Not IsEmptyValue(.Field(fieldName)) Then
                        AddDOMElement(NodeAnnex, mXMLFields.Item(fieldName), .Field(fieldName), 2, (fld.FType = SAFTypeLib.SAFDataType.sdtMoney))
                     End If
                  End If
               Next
            End If
         End With
         mSAFObj = Nothing

         ' L.* follows the named columns, so the record set repeats ID and brings in the link
         ' columns. Names starting with "ID" are filtered out below, and each remaining column
         ' needs an entry in mXMLFields.
         mSAFObj = mSAFConnect.Parent.InitObject("select L.ID, C.RegNo as c7101_Regkood, C.Name as c7102_Nimi, left(C.Country,2) as c7103_RiikKood, O.Code as c7110_TuliKood, L.*" & vbCrLf &
                                                 "from WPTSDL7_100_15 L with (nolock)" & vbCrLf &
                                                 "   inner join GRCompany C with (nolock) on C.ID=L.IDGRCompany" & vbCrLf &
                                                 "   inner join WROECD O with (nolock) on O.ID=L.IDWROECD" & vbCrLf &
                                                 "where L.IDWPTSDL7_15=" & annexID & vbCrLf &
                                                 "order by L.ID")
         With mSAFObj
            If Not .EOF Then
               StartDOMElement(NodeList, NodeAnnex, "tsd_L7_1bList", 2)
            End If
            Do While Not .EOF
               StartDOMElement(NodeRow, NodeList, "tsd_L7_1b", 3)
               Dim fld As SAFTypeLib.ISAFField
               For Each fld In .Fields
                  fieldName = fld.Name
                  If Left(fieldName, 2) <> "ID" And fieldName <> "SYS_FLAGS" Then
                     If Not IsEmptyValue(.Field(fieldName)) Then
                        AddDOMElement(NodeRow, mXMLFields.Item(fieldName), .Field(fieldName), 4, (fld.FType = SAFTypeLib.SAFDataType.sdtMoney))
                     End If
                  End If
               Next
               EndDOMElement(NodeRow, 3)
               .NextRec()
            Loop
            If mSAFObj.RecordCount > 0 Then
               EndDOMElement(NodeList, 2)
            End If
         End With
         mSAFObj = Nothing

         '-----------------------------
         mSAFObj = mSAFConnect.Parent.InitObject("select L.ID, C.RegNo as c7201_Regkood, C.Name as c7202_Nimi, left(C.Country,2) as c7203_RiikKood, O.Code as c7210_TuliKood, L.*" & vbCrLf &
                                                 "from WPTSDL7_200_15 L with (nolock)" & vbCrLf &
                                                 "   inner join GRCompany C with (nolock) on C.ID=L.IDGRCompany" & vbCrLf &
                                                 "   inner join WROECD O with (nolock) on O.ID=L.IDWROECD" & vbCrLf &
                                                 "where L.IDWPTSDL7_15=" & annexID & vbCrLf &
                                                 "order by L.ID")
         With mSAFObj
            If Not .EOF Then
               StartDOMElement(NodeList, NodeAnnex, "tsd_L7_2List", 2)
            End If
            Do While Not .EOF
               StartDOMElement(NodeRow, NodeList, "tsd_L7_2", 3)
               Dim fld As SAFTypeLib.ISAFField
               For Each fld In .Fields
                  fieldName = fld.Name
                  If Left(fieldName, 2) <> "ID" And fieldName <> "SYS_FLAGS" Then
                     If Not IsEmptyValue(.Field(fieldName)) Then
                        AddDOMElement(NodeRow, mXMLFields.Item(fieldName), .Field(fieldName), 4, (fld.FType = SAFTypeLib.SAFDataType.sdtMoney))
                     End If
                  End If
               Next
               EndDOMElement(NodeRow, 3)
               .NextRec()
            Loop
            If mSAFObj.RecordCount > 0 Then
               EndDOMElement(NodeList, 2)
            End If
         End With
         mSAFObj = Nothing
         ' Parts 3 and 4 come from WRTSD_15 for the year and month of DocDate, not from the annex
         ' 7 header, so they do not depend on annexID.
         mSAFObj = mSAFConnect.Parent.InitObject("select L.ID, C.RegNo as c7401_Regkood, C.Name as c7402_Nimi, left(C.Country,2) as c7403_RiikKood, L.*" & vbCrLf &
                                                 "from WRTSD_15 R with (nolock)" & vbCrLf &
                                                 "   inner join WRTSDL7_400_15 L with (nolock) on R.ID=L.IDWRTSD_15" & vbCrLf &
                                                 "   inner join GRCompany C with (nolock) on C.ID=L.IDGRCompany" & vbCrLf &
                                                 "where R.YearNum=" & Year(dateFrom) & " and R.MonthNum=" & Month(dateFrom) & vbCrLf &
                                                 "order by L.ID")
         With mSAFObj
            If Not .EOF Then
               StartDOMElement(NodeList, NodeAnnex, "tsd_L7_3List", 2)
            End If
            Do While Not .EOF
               StartDOMElement(NodeRow, NodeList, "tsd_L7_3", 3)
               Dim fld As SAFTypeLib.ISAFField
               For Each fld In .Fields
                  fieldName = fld.Name
                  If Left(fieldName, 2) <> "ID" And fieldName <> "SYS_FLAGS" Then
                     If Not IsEmptyValue(.Field(fieldName)) Then
                        AddDOMElement(NodeRow, mXMLFields.Item(fieldName), .Field(fieldName), 4, (fld.FType = SAFTypeLib.SAFDataType.sdtMoney))
                     End If
                  End If
               Next
               EndDOMElement(NodeRow, 3)
               .NextRec()
            Loop
            If mSAFObj.RecordCount > 0 Then
               EndDOMElement(NodeList, 2)
            End If
         End With
         mSAFObj = Nothing
         mSAFObj = mSAFConnect.Parent.InitObject("select L.ID, C.RegNo as c7501_Regkood, C.Name as c7502_Nimi, left(C.Country,2) as c7503_RiikKood, L.*" & vbCrLf &
                                                 "from WRTSD_15 R with (nolock)" & vbCrLf &
                                                 "   inner join WRTSDL7_500_15 L with (nolock) on R.ID=L.IDWRTSD_15" & vbCrLf &
                                                 "   inner join GRCompany C with (nolock) on C.ID=L.IDGRCompany" & vbCrLf &
                                                 "where R.YearNum=" & Year(dateFrom) & " and R.MonthNum=" & Month(dateFrom) & vbCrLf &
                                                 "order by L.ID")
         With mSAFObj
            If Not .EOF Then
               StartDOMElement(NodeList, NodeAnnex, "tsd_L7_4List", 2)
            End If
            Do While Not .EOF
               StartDOMElement(NodeRow, NodeList, "tsd_L7_4", 3)
               Dim fld As SAFTypeLib.ISAFField
               For Each fld In .Fields
                  fieldName = fld.Name
                  If Left(fieldName, 2) <> "ID" And fieldName <> "SYS_FLAGS" Then
                     If Not IsEmptyValue(.Field(fieldName)) Then
                        AddDOMElement(NodeRow, mXMLFields.Item(fieldName), .Field(fieldName), 4, (fld.FType = SAFTypeLib.SAFDataType.sdtMoney))
                     End If
                  End If
               Next
               EndDOMElement(NodeRow, 3)
               .NextRec()
            Loop
            If mSAFObj.RecordCount > 0 Then
               EndDOMElement(NodeList, 2)
            End If
         End With
         mSAFObj = Nothing
         EndDOMElement(NodeAnnex, 1)
      End If
      '-----------------------------------------------------

      NodeRoot.AppendChild(domOB.CreateTextNode(vbCrLf & vbTab))
      ' Together with the node before it, this puts the closing root tag on its own line.
      NodeRoot.AppendChild(domOB.CreateTextNode(vbCrLf))

      ' The file is saved before validation, so it stays on disk even when the schema check later
      ' reports errors.
      domOB.Save(FileName)


      ' From here on the export counts as done. Only schema messages can set an error text again.
      mErrText = ""


      xmlRdrSettings = New XmlReaderSettings
      ' The schema is TSD_schema.xsd in the application folder. If it cannot be loaded, the error
      ' ends the export through lExitFunc after the XML file was already written.
      xmlRdrSettings.Schemas.Add("", My.Application.Info.DirectoryPath & "\TSD_schema.xsd")
      xmlRdrSettings.ValidationType = System.Xml.ValidationType.Schema
      ' The handler appends to xmlValidationErrors, so reading the file fills that field.
      AddHandler xmlRdrSettings.ValidationEventHandler, AddressOf ValidationEventHandler
      xmlRdr = XmlReader.Create(FileName, xmlRdrSettings)

      xmlValidationErrors = ""
      ' Reading to the end makes the validating reader raise its events for the whole file. The
      ' loop body has nothing to do.
      While xmlRdr.Read
      End While
      xmlRdr.Close()


      ' Warnings count as well: any text the handler collected makes the result an error message
      ' listing each entry.
      If xmlValidationErrors <> "" Then
         mErrText = UIStrings.SStr(UIStrings.safStrings.str_ErrXML) & "!" & vbCrLf & vbCrLf & xmlValidationErrors
      End If


lExitXML:

      If ExportType = "TSDPersons" Then
         ' The text file takes the XML name with its last four characters replaced; for example,
         ' "report.xml" becomes "report.tsd".
         tsdPath = Left(FileName, Len(FileName) - 4) & ".tsd"
         ' From here on, errors do not jump to lExitFunc. Execution moves to the next statement,
         ' and cleanup still picks up the error description.
         On Error Resume Next
         If System.IO.File.Exists(tsdPath) Then
            ' Answering No leaves mErrText at the generic error text, so cleanup reports that
            ' message.
            If mCallback.MsgBox(123, UIStrings.SStr(UIStrings.safStrings.msg_OverwriteFile), SAFTypeLib.SAFMsgBoxStyle.vbYesNo + SAFTypeLib.SAFMsgBoxStyle.vbQuestion) = SAFTypeLib.SAFMsgBoxResult.vbNo Then GoTo lExitFunc
         End If
         ' False overwrites an existing file. WriteLine adds a CRLF after the last row's own CRLF,
         ' so the file ends with an empty line, which the group merge skips.
         tsdWriter = New System.IO.StreamWriter(tsdPath, False)
         tsdWriter.WriteLine(tsdText)
         tsdWriter.Close()
         ' The generic error text is cleared only after the write. A write error still reaches
         ' cleanup through the error description.
         mErrText = ""
      End If

' Every path, with or without an error, ends here and goes on to lExitCleanup.
lExitFunc:
      GoTo lExitCleanup
      Resume
lExitCleanup:

      ' The description is read before the next On Error statement, because that statement resets
      ' Err. An empty text means no runtime error happened.
      Dim errDesc As String = Err.Description
      On Error Resume Next
      NodeRoot = Nothing

      domOB = Nothing
      If Not mSAFObj Is Nothing Then
         mSAFObj.Filter = ""
         mSAFObj = Nothing
      End If

      ' Closes a reader left open when an error occurred while a group file was being read.
      If Not tSR Is Nothing Then tSR.Close()

      If ExportType = "TSDGroup" And tWhere <> "" Then
         ' Rows merged from the files last only for this export. After every group export,
         ' successful or not, they are deleted from annexes 1 and 2 of every selected document.
         ' Rows linked to a person are kept.
         mSAFConnect.ExecuteSQL("delete from WPTSDL1_15 where IDWPTSD_15 in (select T.ID from WPTSD_15 T where " & tWhere & ") and IDWRPerson is null", SAFTypeLib.SQLExecuteEnum.ecPost)
         mSAFConnect.ExecuteSQL("delete from WPTSDL2_15 where IDWPTSD_15 in (select T.ID from WPTSD_15 T where " & tWhere & ") and IDWRPerson is null", SAFTypeLib.SQLExecuteEnum.ecPost)
      End If

      ' Success needs both an empty mErrText and no runtime error. lHasRecords is not set in this
      ' method, so with a callback the success message is shown on every success.
      If mErrText = "" And errDesc = "" Then
         If Not mCallback Is Nothing Then
            mCallback.Notify(124, SAFTypeLib.enuSAFNotifies.nfn_SetStatusText, "", System.Reflection.Missing.Value)
            If Not lHasRecords Then

               mCallback.MsgBox(124, UIStrings.SStr(UIStrings.safStrings.msg_ExSuccess), SAFTypeLib.SAFMsgBoxStyle.vbOKOnly)
            End If
         Else
            ' Without a callback the result goes into the "Error" entry: "OK" on success, and
            ' otherwise the message followed by the error description.
            mProperties("Error") = "OK"
         End If
      Else
         If Not mCallback Is Nothing Then
            mCallback.Notify(124, SAFTypeLib.enuSAFNotifies.nfn_SetStatusText, " ", System.Reflection.Missing.Value)
            mCallback.MsgBox(124, mErrText & vbCrLf & errDesc, SAFTypeLib.SAFMsgBoxStyle.vbOKOnly + SAFTypeLib.SAFMsgBoxStyle.vbExclamation)
         Else
            mProperties("Error") = mErrText & vbCrLf & errDesc
         End If
      End If
      Err.Clear()

   End Function

   ''' <summary>
   ''' Doubles single quotes for use inside a T-SQL string literal; callers wrap the result in
   ''' N'...'. Example: a'b becomes a''b.
   ''' </summary>
   Private Function SqlText(ByVal value As String) As String
      Return Microsoft.VisualBasic.Replace(value, "'", "''")
   End Function

   ''' <summary>
   ''' Returns the trimmed text when it parses as a decimal in the invariant culture with
   ''' NumberStyles.Float, and otherwise the literal NULL. Examples: " 7 " gives "7" and "1e3" gives
   ''' "1e3", while "12,50" and "" give "NULL".
   ''' </summary>
   Private Function SqlNumber(ByVal value As String) As String
      Dim parsed As Decimal
      If Decimal.TryParse(value, Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, parsed) Then
         Return value.Trim()
      End If
      Return "NULL"
   End Function

   ''' <summary>
   ''' Adds each schema error or warning on a new line with an "ERROR:" or "WARNING:" prefix.
   ''' </summary>
   Private Sub ValidationEventHandler(ByVal sender As Object, ByVal e As System.Xml.Schema.ValidationEventArgs)
      If e.Severity = Schema.XmlSeverityType.Error Then
         xmlValidationErrors = xmlValidationErrors & vbCrLf & "ERROR:" & e.Message
      ElseIf e.Severity = Schema.XmlSeverityType.Warning Then
         xmlValidationErrors = xmlValidationErrors & vbCrLf & "WARNING:" & e.Message
      End If
   End Sub

   ''' <summary>
   ''' Creates the attribute in domOB and sets it on the element. SetAttributeNode replaces an
   ''' existing attribute of the same name.
   ''' </summary>
   Private Sub AddDOMAttribute(ByRef ParentNode As System.Xml.XmlElement, ByVal AttributeName As String, ByVal AttributeValue As String)
      Dim xmlAtr As XmlAttribute

      xmlAtr = domOB.CreateAttribute(AttributeName)
      xmlAtr.Value = AttributeValue
      ParentNode.SetAttributeNode(xmlAtr)
   End Sub

   ''' <summary>
   ''' Turns a value into element text. Currency, Double and Decimal values, and any value for
   ''' FineRatePerDay, count as numbers: zero gives "0" with ForceNumericValue and empty text
   ''' without it. Other numbers get two decimals, with the separator returned by Vb6Format(0, ".")
   ''' replaced by a dot, so 1234.5 gives "1234.50". Dates become year-month-day, and anything else
   ''' goes through CStr, so Integer values such as the year stay plain.
   ''' </summary>
   Private Sub AddDOMElement(ByRef ParentNode As System.Xml.XmlElement, ByVal ElementName As String, ByVal ElementValue As Object, Optional TabNum As Integer = 0, Optional ForceNumericValue As Boolean = False)
      Dim xmlElm As System.Xml.XmlElement

      ' Any conversion error ends the procedure at lExitError without adding the element, and the
      ' export carries on.
      On Error GoTo lExitError
      If TypeName(ElementValue) = "Currency" Or TypeName(ElementValue) = "Double" Or TypeName(ElementValue) = "Decimal" Or ElementName = "FineRatePerDay" Then
         If CDbl(ElementValue) = 0 Then
            If ForceNumericValue Then
               ElementValue = "0"
            Else
               ElementValue = ""
            End If
         Else
            If ElementName = "ItemAmount" Then
               ' ItemAmount is rounded to four decimals, and CDbl then drops the trailing zeros:
               ' 2.5 gives "2.5000", then 2.5, written as "2.5".
               ElementValue = Microsoft.VisualBasic.Replace(CDbl(Vb6Format(ElementValue, "0.0000")), Vb6Format(0, "."), ".")
            Else
               ElementValue = Microsoft.VisualBasic.Replace(Vb6Format(ElementValue, "0.00"), Vb6Format(0, "."), ".")
            End If
         End If
      ElseIf TypeName(ElementValue) = "Date" Then
         ' Month and day are padded with leading zeros to two digits, so month 3 and day 7 become
         ' "03" and "07".
         ElementValue = Year(CDate(ElementValue)) & "-" & New String("0", 2 - Len(CStr(Month(CDate(ElementValue))))) & Month(CDate(ElementValue)) & "-" & New String("0", 2 - Len(CStr(Day(CDate(ElementValue))))) & Day(CDate(ElementValue))
      Else
         ElementValue = CStr(ElementValue)
      End If
      ' An empty E-mailAddress is left out entirely. Other names get an element even when their
      ' text is empty.
      If ElementName = "E-mailAddress" And (ElementValue = "") Then
      Else
         ' The text node before the element is its indentation: a CRLF followed by TabNum tabs.
         ParentNode.AppendChild(domOB.CreateTextNode(vbCrLf & New String(vbTab, TabNum)))
         'Lisame elemendi
         xmlElm = domOB.CreateElement(ElementName)
         ' Empty text leaves the element with no content, which is what the zero rule above
         ' produces for numbers that are not forced.
         If (ElementValue) <> "" Then xmlElm.InnerText = ElementValue
         ParentNode.AppendChild(xmlElm)
      End If
lExitError:
      Exit Sub
      Resume
   End Sub
   ''' <summary>
   ''' Appends indentation and a new empty element to ParentNode and returns the element through
   ''' ChildNode. The caller's variable then points at that element for the AddDOMElement calls that
   ''' follow.
   ''' </summary>
   Private Sub StartDOMElement(ByRef ChildNode As System.Xml.XmlElement, ByRef ParentNode As System.Xml.XmlElement, ByVal ElementName As String, Optional TabNum As Integer = 0)

      ParentNode.AppendChild(domOB.CreateTextNode((vbCrLf & New String(vbTab, TabNum))))
      'Kui tehakse uus lisa

      ChildNode = domOB.CreateElement(ElementName)
      ParentNode.AppendChild(ChildNode)

   End Sub
   ''' <summary>
   ''' The element is already in the tree, so nothing is closed in the XML sense. This adds
   ''' indentation before its end tag when TabNum is not 0 and clears the caller's variable. Using
   ''' that variable again before the next StartDOMElement raises an error.
   ''' </summary>
   Private Sub EndDOMElement(ByRef ChildNode As System.Xml.XmlElement, Optional TabNum As Integer = 0)
      'LisaList closing
      If TabNum <> 0 Then
         ChildNode.AppendChild(domOB.CreateTextNode(vbCrLf & New String(vbTab, TabNum)))
      End If
      ChildNode = Nothing
   End Sub
   ''' <summary>
   ''' Returns True when reading the field raises no error and False when it does. The value read is
   ''' discarded.
   ''' </summary>
   Private Function FieldExists(ByRef SAFObj As SAFTypeLib.ISAFObject, ByVal FieldName As String) As Boolean
      Dim AField As Object
      On Error GoTo errExit
      AField = SAFObj.Field(FieldName)
      FieldExists = True
      Exit Function
errExit:
      FieldExists = False
   End Function
   Private Sub InitializeXMLFieldCollection()

      ' OrdinalIgnoreCase lets lookups match any letter case. Each key maps to the same name, so
      ' the stored value fixes the spelling of the element. Adding a key twice would raise an
      ' error during construction.
      mXMLFields = New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)

      mXMLFields.Add("c1000_Kood", "c1000_Kood")
      mXMLFields.Add("c1010_Nimi", "c1010_Nimi")
      mXMLFields.Add("c1020_ValiKood", "c1020_ValiKood")
      mXMLFields.Add("c1030_Summa", "c1030_Summa")
      mXMLFields.Add("c1040_OtMaar", "c1040_OtMaar")
      mXMLFields.Add("c1050_RiikKood", "c1050_RiikKood")
      mXMLFields.Add("c1060_Smvm", "c1060_Smvm")
      mXMLFields.Add("c1070_TvpVah", "c1070_TvpVah")
      mXMLFields.Add("c1080_KuumVah", "c1080_KuumVah")
      mXMLFields.Add("c1090_KuumSuur", "c1090_KuumSuur")
      mXMLFields.Add("c1100_Sm", "c1100_Sm")
      mXMLFields.Add("c1110_Kp", "c1110_Kp")
      mXMLFields.Add("c1120_Tkvm", "c1120_Tkvm")
      mXMLFields.Add("c1130_Tk", "c1130_Tk")
      mXMLFields.Add("c1140_Ttk", "c1140_Ttk")
      mXMLFields.Add("c1160_610", "c1160_610")
      mXMLFields.Add("c1160_620", "c1160_620")
      mXMLFields.Add("c1160_630", "c1160_630")
      mXMLFields.Add("c1160_640", "c1160_640")
      mXMLFields.Add("c1170_Tm", "c1170_Tm")

      mXMLFields.Add("c2000_Kood", "c2000_Kood")
      mXMLFields.Add("c2010_Nimi", "c2010_Nimi")
      mXMLFields.Add("c2020_RiikKood", "c2020_RiikKood")
      mXMLFields.Add("c2030_ValiKood", "c2030_ValiKood")
      mXMLFields.Add("c2040_Summa", "c2040_Summa")
      mXMLFields.Add("c2050_OtMaar", "c2050_OtMaar")
      mXMLFields.Add("c2060_RiikKood", "c2060_RiikKood")
      mXMLFields.Add("c2070_Smvm", "c2070_Smvm")
      mXMLFields.Add("c2080_TvpVah", "c2080_TvpVah")
      mXMLFields.Add("c2090_KuumVah", "c2090_KuumVah")
      mXMLFields.Add("c2100_KuumSuur", "c2100_KuumSuur")
      mXMLFields.Add("c2110_Sm", "c2110_Sm")
      mXMLFields.Add("c2120_Tkvm", "c2120_Tkvm")
      mXMLFields.Add("c2130_Tk", "c2130_Tk")
      mXMLFields.Add("c2140_Ttk", "c2140_Ttk")
      mXMLFields.Add("c2150_Tmvm", "c2150_Tmvm")
      mXMLFields.Add("c2160_TmMaar", "c2160_TmMaar")
      mXMLFields.Add("c2170_Tm", "c2170_Tm")

      mXMLFields.Add("c3000_VKasum", "c3000_VKasum")
      mXMLFields.Add("c3010_Mv", "c3010_Mv")
      mXMLFields.Add("c3020_RiikKood", "c3020_RiikKood")
      mXMLFields.Add("c3200_VKokku", "c3200_VKokku")
      mXMLFields.Add("c3210_MKokku", "c3210_MKokku")
      mXMLFields.Add("c3220_VAlgjaak", "c3220_VAlgjaak")
      mXMLFields.Add("c3230_VabaV", "c3230_VabaV")
      mXMLFields.Add("c3240_MAlgjaak", "c3240_MAlgjaak")
      mXMLFields.Add("c3250_VabaM", "c3250_VabaM")
      mXMLFields.Add("c3260_MvKasumV", "c3260_MvKasumV")
      mXMLFields.Add("c3270_MKasum", "c3270_MKasum")
      mXMLFields.Add("c3280_Tm", "c3280_Tm")
      mXMLFields.Add("c3290_MaTmM", "c3290_MaTmM")
      mXMLFields.Add("c3300_TmEj", "c3300_TmEj")
      mXMLFields.Add("c3310_VJaak", "c3310_VJaak")
      mXMLFields.Add("c3320_MJaak", "c3320_MJaak")
      mXMLFields.Add("c3405_YVKokku", "c3405_YVKokku")
      mXMLFields.Add("c3505_YMKokku", "c3505_YMKokku")
      mXMLFields.Add("c3605_YVmKokku", "c3605_YVmKokku")
      mXMLFields.Add("c3030_KoodE", "c3030_KoodE")
      mXMLFields.Add("c3040_KoodR", "c3040_KoodR")
      mXMLFields.Add("c3050_Nimi", "c3050_Nimi")
      mXMLFields.Add("c3060_RiikKood", "c3060_RiikKood")
      mXMLFields.Add("c3070_Kpv", "c3070_Kpv")
      mXMLFields.Add("c3080_TuliKood", "c3080_TuliKood")
      mXMLFields.Add("c3090_DSo", "c3090_DSo")
      mXMLFields.Add("c3100_OvSo", "c3100_OvSo")
      mXMLFields.Add("c3110_VM", "c3110_VM")
      mXMLFields.Add("c3120_Tulu", "c3120_Tulu")
      mXMLFields.Add("c3130_KpTm", "c3130_KpTm")
      mXMLFields.Add("c3140_KinnitusTun", "c3140_KinnitusTun")
      mXMLFields.Add("c3150_TmMm", "c3150_TmMm")
      mXMLFields.Add("c3160_Vs", "c3160_Vs")
      mXMLFields.Add("c3170_Nt", "c3170_Nt")
      mXMLFields.Add("c3401_Kood", "c3401_Kood")
      mXMLFields.Add("c3402_Nimi", "c3402_Nimi")
      mXMLFields.Add("c3403_Kpv", "c3403_Kpv")
      mXMLFields.Add("c3404_YV", "c3404_YV")
      mXMLFields.Add("c3501_Kood", "c3501_Kood")
      mXMLFields.Add("c3502_Nimi", "c3502_Nimi")
      mXMLFields.Add("c3503_Kpv", "c3503_Kpv")
      mXMLFields.Add("c3504_YM", "c3504_YM")
      mXMLFields.Add("c3601_Kood", "c3601_Kood")
      mXMLFields.Add("c3602_Nimi", "c3602_Nimi")
      mXMLFields.Add("c3603_Kpv", "c3603_Kpv")
      mXMLFields.Add("c3604_YVm", "c3604_YVm")
      mXMLFields.Add("c4000_ElKulu", "c4000_ElKulu")
      mXMLFields.Add("c4010_KiKulu", "c4010_KiKulu")
      mXMLFields.Add("c4020_LaKulu", "c4020_LaKulu")
      mXMLFields.Add("c4030_Is", "c4030_Is")
      mXMLFields.Add("c4040_Ts", "c4040_Ts")
      mXMLFields.Add("c4050_Mv", "c4050_Mv")
      mXMLFields.Add("c4060_SoLaen", "c4060_SoLaen")
      mXMLFields.Add("c4061_TuruIntr", "c4061_TuruIntr")
      mXMLFields.Add("c4062_LaenIntr", "c4062_LaenIntr")
      mXMLFields.Add("c4070_AllaTh", "c4070_AllaTh")
      mXMLFields.Add("c4071_Th", "c4071_Th")
      mXMLFields.Add("c4072_Rh", "c4072_Rh")
      mXMLFields.Add("c4080_OoTulu", "c4080_OoTulu")
      mXMLFields.Add("c4081_OoTh", "c4081_OoTh")
      mXMLFields.Add("c4082_ORh", "c4082_ORh")
      mXMLFields.Add("c4083_Op", "c4083_Op")
      mXMLFields.Add("c4090_YleTh", "c4090_YleTh")
      mXMLFields.Add("c4091_Rh", "c4091_Rh")
      mXMLFields.Add("c4092_Th", "c4092_Th")
      mXMLFields.Add("c4100_LoobuRn", "c4100_LoobuRn")
      mXMLFields.Add("c4110_KoKulu", "c4110_KoKulu")
      mXMLFields.Add("c4120_TeKulu", "c4120_TeKulu")
      mXMLFields.Add("c4130_MEs", "c4130_MEs")
      mXMLFields.Add("c4140_EsSumma", "c4140_EsSumma")
      mXMLFields.Add("c4150_EiTm", "c4150_EiTm")
      mXMLFields.Add("c4160_EiSm", "c4160_EiSm")
      mXMLFields.Add("c4170_TmEj", "c4170_TmEj")
      mXMLFields.Add("c4180_Sm", "c4180_Sm")
      mXMLFields.Add("c4181_SmEs", "c4181_SmEs")
      mXMLFields.Add("c5000_Ki", "c5000_Ki")
      mXMLFields.Add("c5010_IKiKuu", "c5010_IKiKuu")
      mXMLFields.Add("c5020_IKiAasta", "c5020_IKiAasta")
      mXMLFields.Add("c5030_IIsmv", "c5030_IIsmv")
      mXMLFields.Add("c5040_IKasSumma", "c5040_IKasSumma")
      mXMLFields.Add("c5050_10Prots", "c5050_10Prots")
      mXMLFields.Add("c5060_IMs", "c5060_IMs")
      mXMLFields.Add("c5070_ITm", "c5070_ITm")
      mXMLFields.Add("c5080_ITasTm", "c5080_ITasTm")
      mXMLFields.Add("c5090_ITagTm", "c5090_ITagTm")
      mXMLFields.Add("c5100_KyKuluKuu", "c5100_KyKuluKuu")
      mXMLFields.Add("c5110_KyKuluAasta", "c5110_KyKuluAasta")
      mXMLFields.Add("c5120_KyIsmv", "c5120_KyIsmv")
      mXMLFields.Add("c5130_KyTm", "c5130_KyTm")
      mXMLFields.Add("c5140_KyTasTm", "c5140_KyTasTm")
      mXMLFields.Add("c5150_KyTagTm", "c5150_KyTagTm")
      mXMLFields.Add("c5160_TasTmEj", "c5160_TasTmEj")
      mXMLFields.Add("c5170_TagTmEj", "c5170_TagTmEj")
      mXMLFields.Add("c5180_MaKi", "c5180_MaKi")
      mXMLFields.Add("c5190_TmEj", "c5190_TmEj")

      mXMLFields.Add("c6000_TVahe", "c6000_TVahe")
      mXMLFields.Add("c6010_Trsr", "c6010_Trsr")
      mXMLFields.Add("c6011_ETrsr", "c6011_ETrsr")
      mXMLFields.Add("c6020_Intr", "c6020_Intr")
      mXMLFields.Add("c6021_EIntr", "c6021_EIntr")
      mXMLFields.Add("c6030_Kvara", "c6030_Kvara")
      mXMLFields.Add("c6040_Kkt", "c6040_Kkt")
      mXMLFields.Add("c6041_EKkt", "c6041_EKkt")
      mXMLFields.Add("c6050_Pistis", "c6050_Pistis")
      mXMLFields.Add("c6060_Lm", "c6060_Lm")
      mXMLFields.Add("c6070_PdokVm", "c6070_PdokVm")
      mXMLFields.Add("c6080_KvmMuu", "c6080_KvmMuu")
      mXMLFields.Add("c6090_Vpk", "c6090_Vpk")
      mXMLFields.Add("c6100_Osk", "c6100_Osk")
      mXMLFields.Add("c6110_Kahj", "c6110_Kahj")
      mXMLFields.Add("c6120_Laen", "c6120_Laen")
      mXMLFields.Add("c6130_KrKah", "c6130_KrKah")
      mXMLFields.Add("c6140_MsVhnd", "c6140_MsVhnd")
      mXMLFields.Add("c6150_SumKokku", "c6150_SumKokku")
      mXMLFields.Add("c6160_Tasutav", "c6160_Tasutav")
      mXMLFields.Add("c6170_Tagast", "c6170_Tagast")
      mXMLFields.Add("c6141_Kuu", "c6141_Kuu")
      mXMLFields.Add("c6142_Aasta", "c6142_Aasta")
      mXMLFields.Add("c6143_Summa", "c6143_Summa")
      mXMLFields.Add("c6200_Kood", "c6200_Kood")
      mXMLFields.Add("c6210_Nimi", "c6210_Nimi")
      mXMLFields.Add("c6220_RiikKood", "c6220_RiikKood")
      mXMLFields.Add("c6230_MSumma", "c6230_MSumma")

      mXMLFields.Add("c7010_VmMaksust", "c7010_VmMaksust")
      mXMLFields.Add("c7020_OmakapSmEnne2015", "c7020_OmakapSmEnne2015")
      mXMLFields.Add("c7030_OmakapSm", "c7030_OmakapSm")
      mXMLFields.Add("c7040_OmakapSmKokku", "c7040_OmakapSmKokku")
      mXMLFields.Add("c7050_OmakapSmKorrig", "c7050_OmakapSmKorrig")
      mXMLFields.Add("c7060_OmakapVm", "c7060_OmakapVm")
      mXMLFields.Add("c7070_OmakapValjamaksmata", "c7070_OmakapValjamaksmata")
      mXMLFields.Add("c7080_VmYleSmMaksust", "c7080_VmYleSmMaksust")
      mXMLFields.Add("c7160_VrTasutudTm", "c7160_VrTasutudTm")
      mXMLFields.Add("c7170_VrTasutudTmKorrig", "c7170_VrTasutudTmKorrig")
      mXMLFields.Add("c7180_VrVahendus", "c7180_VrVahendus")
      mXMLFields.Add("c7190_VrVmTmKasutamata", "c7190_VrVmTmKasutamata")
      mXMLFields.Add("c7200_TasutavTm", "c7200_TasutavTm")
      mXMLFields.Add("c7290_MvVm", "c7290_MvVm")
      mXMLFields.Add("c7300_MvVmKorrig", "c7300_MvVmKorrig")
      mXMLFields.Add("c7310_MvVmDiv", "c7310_MvVmDiv")
      mXMLFields.Add("c7320_MvVmOmakap", "c7320_MvVmOmakap")
      mXMLFields.Add("c7330_MvVmKasutamata", "c7330_MvVmKasutamata")
      mXMLFields.Add("c7101_Regkood", "c7101_Regkood")
      mXMLFields.Add("c7102_Nimi", "c7102_Nimi")
      mXMLFields.Add("c7103_RiikKood", "c7103_RiikKood")
      mXMLFields.Add("c7110_TuliKood", "c7110_TuliKood")
      mXMLFields.Add("c7120_Kpv", "c7120_Kpv")
      mXMLFields.Add("c7130_VrSumma", "c7130_VrSumma")
      mXMLFields.Add("c7140_VrTasutudTm", "c7140_VrTasutudTm")
      mXMLFields.Add("c7150_KohustVahendSumma", "c7150_KohustVahendSumma")
      mXMLFields.Add("c7201_Regkood", "c7201_Regkood")
      mXMLFields.Add("c7202_Nimi", "c7202_Nimi")
      mXMLFields.Add("c7203_RiikKood", "c7203_RiikKood")
      mXMLFields.Add("c7210_TuliKood", "c7210_TuliKood")
      mXMLFields.Add("c7220_Kpv", "c7220_Kpv")
      mXMLFields.Add("c7230_OsalusDiv", "c7230_OsalusDiv")
      mXMLFields.Add("c7240_OsalusOmakap", "c7240_OsalusOmakap")
      mXMLFields.Add("c7250_Summa", "c7250_Summa")
      mXMLFields.Add("c7260_VrTasutudTm", "c7260_VrTasutudTm")
      mXMLFields.Add("c7270_VrMaksustKasum", "c7270_VrMaksustKasum")
      mXMLFields.Add("c7280_Mvt", "c7280_Mvt")
      mXMLFields.Add("c7401_Regkood", "c7401_Regkood")
      mXMLFields.Add("c7402_Nimi", "c7402_Nimi")
      mXMLFields.Add("c7403_RiikKood", "c7403_RiikKood")
      mXMLFields.Add("c7410_AyhSmYleVm", "c7410_AyhSmYleVm")
      mXMLFields.Add("c7420_PtkSmYleVm", "c7420_PtkSmYleVm")
      mXMLFields.Add("c7430_AyhVrTasutudTm", "c7430_AyhVrTasutudTm")
      mXMLFields.Add("c7440_PtkVrTasutudTm", "c7440_PtkVrTasutudTm")
      mXMLFields.Add("c7450_AyhVmt", "c7450_AyhVmt")
      mXMLFields.Add("c7460_PtkVmt", "c7460_PtkVmt")
      mXMLFields.Add("c7501_Regkood", "c7501_Regkood")
      mXMLFields.Add("c7502_Nimi", "c7502_Nimi")
      mXMLFields.Add("c7503_RiikKood", "c7503_RiikKood")
      mXMLFields.Add("c7510_AyhSm", "c7510_AyhSm")
      mXMLFields.Add("c7520_PtkSm", "c7520_PtkSm")
      mXMLFields.Add("c7530_AyhVrTasutudTm", "c7530_AyhVrTasutudTm")
      mXMLFields.Add("c7540_PtkVrTasutudTm", "c7540_PtkVrTasutudTm")
      mXMLFields.Add("c7550_AyhVmt", "c7550_AyhVmt")
      mXMLFields.Add("c7560_PtkVmt", "c7560_PtkVmt")
      mXMLFields.Add("_Summa", "_Summa")

   End Sub

   ''' <summary>
   ''' Import is not supported here: this returns Nothing, and ImportFileMask offers an empty mask.
   ''' </summary>
   Public Function ImportData(ByVal SAFConnect As SAFTypeLib.ISAFConnect, ByVal FileName As String) As Object Implements Mellaria.SAF.SAFPluginNET.ISAFImportExportNET.ImportData
      Return Nothing
   End Function

   Public ReadOnly Property ImportFileMask() As String Implements Mellaria.SAF.SAFPluginNET.ISAFImportExportNET.ImportFileMask
      Get
         Return ""
      End Get
   End Property

   ''' <summary>
   ''' Auto-properties with no logic of their own; ExportData reads neither of them.
   ''' </summary>
   Public Property IsNETPlugin As Boolean Implements Mellaria.SAF.SAFPluginNET.ISAFImportExportNET.IsNETPlugin

   Public Property Mode As String Implements Mellaria.SAF.SAFPluginNET.ISAFImportExportNET.Mode

   ''' <summary>
   ''' Counts as empty a String that is "" or "0", and a non-string whose text parses as a Double
   ''' equal to zero. So Decimal 0 is empty and the string "0.00" is not. DBNull and Nothing give
   ''' "", which does not parse, so they count as not empty.
   ''' </summary>
   Private Function IsEmptyValue(val As Object) As Boolean
      Dim strVal = Convert.ToString(val)
      IsEmptyValue = False
      If TypeName(val) = "String" Then
         If strVal = "" Or strVal = "0" Then Return True
      Else
         If Double.TryParse(strVal, Nothing) AndAlso CDbl(val) = 0 Then Return True
      End If
   End Function


End Class
