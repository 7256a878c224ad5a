' Stand-in for the host program: the host's types that the plug-in uses, with only the members
' that TSDExp.vb calls. The host itself is a whole accounting program and is not rebuilt here.

Namespace SAFTypeLib

   Public Enum enuSAFNotifies
      nfn_VB6Timer = 1
      nfn_Progress_Percent = 2
      nfn_SetStatusText = 3
   End Enum

   ''' <summary>The values of VB's own MsgBox styles, so that they add up the same way.</summary>
   Public Enum SAFMsgBoxStyle
      vbOKOnly = 0
      vbYesNo = 4
      vbQuestion = 32
      vbExclamation = 48
   End Enum

   Public Enum SAFMsgBoxResult
      vbOK = 1
      vbYes = 6
      vbNo = 7
   End Enum

   Public Enum SQLExecuteEnum
      ecPost = 1
   End Enum

   Public Enum SAFRecordSetType
      rsForwardOnly = 1
      rsSnapshot = 2
   End Enum

   Public Enum SAFDataType
      sdtText = 1
      sdtMemo = 2
      sdtMoney = 3
      sdtOther = 4
   End Enum

   Public Enum SAFLanguageEnum
      lngdefault = 0
      lngCurrent = 1
   End Enum

   ''' <summary>Messages from the plug-in back to the host.</summary>
   Public Interface ISAFCallback
      Sub Notify(ByVal ID As Integer, ByVal Notify As enuSAFNotifies, ByVal Param1 As Object, ByVal Param2 As Object)
      Function MsgBox(ByVal ID As Integer, ByVal Prompt As String, ByVal Buttons As SAFMsgBoxStyle) As SAFMsgBoxResult
   End Interface

   Public Interface ISAFParams
      Default Property Item(ByVal Key As String) As Object
   End Interface

   Public Interface ISAFField
      ReadOnly Property Name As String
      ReadOnly Property FType As SAFDataType
   End Interface

   ''' <summary>Every column of a record set in select order; Item finds the first of a name.</summary>
   Public Interface ISAFFields
      Inherits IEnumerable
      Default ReadOnly Property Item(ByVal Name As String) As ISAFField
   End Interface

   ''' <summary>A record set.</summary>
   Public Interface ISAFObject
      ReadOnly Property SAFConnect As ISAFConnect
      ReadOnly Property EOF As Boolean
      ReadOnly Property RecordCount As Integer
      ReadOnly Property Field(ByVal Name As String) As Object
      ReadOnly Property Fields As ISAFFields
      Property Filter As String
      Sub NextRec()
   End Interface

   ''' <summary>The host application behind a connection.</summary>
   Public Interface ISAFApplication
      Function InitObject(ByVal SQL As String, Optional ByVal Reserved1 As Object = Nothing, Optional ByVal Reserved2 As Object = Nothing, Optional ByVal Reserved3 As Object = Nothing, Optional ByVal RecordSetType As SAFRecordSetType = SAFRecordSetType.rsSnapshot) As ISAFObject
      Function Translate(ByVal Term As String, Optional ByVal FromLanguage As SAFLanguageEnum = SAFLanguageEnum.lngdefault, Optional ByVal ToLanguage As SAFLanguageEnum = SAFLanguageEnum.lngCurrent) As String
   End Interface

   ''' <summary>The host's database connection. The last flag of the option calls is passed
   ''' through by every caller as False.</summary>
   Public Interface ISAFConnect
      ReadOnly Property UserID As Integer
      ReadOnly Property Parent As ISAFApplication
      Function GetUserOption(ByVal UserID As Integer, ByVal Section As String, ByVal Key As String, ByVal DefaultValue As Object, Optional ByVal Flag As Boolean = False) As Object
      Function GetOption(ByVal OwnerID As Integer, ByVal Section As String, ByVal Key As String, ByVal DefaultValue As Object, Optional ByVal Flag As Boolean = False) As Object
      Sub ExecuteSQL(ByVal SQL As String, Optional ByVal Mode As SQLExecuteEnum = SQLExecuteEnum.ecPost)
   End Interface

End Namespace

Namespace Mellaria.SAF.SAFPluginNET

   ''' <summary>The interface through which the host loads and drives an import/export plug-in.</summary>
   Public Interface ISAFImportExportNET
      WriteOnly Property Callback As SAFTypeLib.ISAFCallback
      Property Properties As SAFTypeLib.ISAFParams
      Property IsNETPlugin As Boolean
      Property Mode As String
      ReadOnly Property ImportFileMask As String
      Function SetOptions(ByVal SAFObject As SAFTypeLib.ISAFObject, ByVal Selection As Object) As Boolean
      Function ExportData(ByVal SAFObject As SAFTypeLib.ISAFObject, ByVal Selection As Object, ByVal FileName As String) As Object
      Function ImportData(ByVal SAFConnect As SAFTypeLib.ISAFConnect, ByVal FileName As String) As Object
   End Interface

End Namespace
