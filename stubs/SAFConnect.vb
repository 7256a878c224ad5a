' Stand-in for the host program: its database connection, played by a private MariaDB server
' (started by tsddb.sh), and the record set that queries give back.

''' <summary>A connection that runs the plug-in's SQL Server dialect on MariaDB. It is its own
''' Parent, the host application.</summary>
Public Class SAFConnect
   Implements SAFTypeLib.ISAFConnect, SAFTypeLib.ISAFApplication

   ''' <summary>The socket and database that tsddb.sh sets up.</summary>
   Public Const DefaultConnectionString As String = "Server=/tmp/tsdexp-mariadb/mysqld.sock;Protocol=Unix;Database=tsdexp;User ID=root"

   Private Shared ReadOnly mTerms As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase) From {
      {"IdentityCode", "Identity code"},
      {"Err_MustHaveaValue", " must have a value"}}

   Private ReadOnly mConnection As MySqlConnection

   Public Sub New(Optional ByVal ConnectionString As String = DefaultConnectionString)
      mConnection = New MySqlConnection(ConnectionString)
      mConnection.Open()
   End Sub

   Public Property UserID As Integer = 1 Implements SAFTypeLib.ISAFConnect.UserID

   Public ReadOnly Property Parent As SAFTypeLib.ISAFApplication Implements SAFTypeLib.ISAFConnect.Parent
      Get
         Return Me
      End Get
   End Property

   ''' <summary>Rewrites only what MariaDB cannot read in the plug-in's statements.</summary>
   Private Shared Function ToMariaDB(ByVal SQL As String) As String
      SQL = Regex.Replace(SQL, "\s+with\s*\(nolock\)", "", RegexOptions.IgnoreCase)
      SQL = Regex.Replace(SQL, "\bisnull\(", "ifnull(", RegexOptions.IgnoreCase)
      SQL = Regex.Replace(SQL, "([\w.]+)\+(N'[^']*')\+([\w.]+)", "concat($1,$2,$3)")
      Dim top As Match = Regex.Match(SQL, "^\s*select\s+top\s+(\d+)\s", RegexOptions.IgnoreCase)
      If top.Success Then SQL = "select " & SQL.Substring(top.Length) & " limit " & top.Groups(1).Value
      Return SQL
   End Function

   Private Function Command(ByVal SQL As String) As MySqlCommand
      Return New MySqlCommand(SQL, mConnection)
   End Function

   Public Sub ExecuteSQL(ByVal SQL As String, Optional ByVal Mode As SAFTypeLib.SQLExecuteEnum = SAFTypeLib.SQLExecuteEnum.ecPost) Implements SAFTypeLib.ISAFConnect.ExecuteSQL
      Command(ToMariaDB(SQL)).ExecuteNonQuery()
   End Sub

   Public Function InitObject(ByVal SQL As String, Optional ByVal Reserved1 As Object = Nothing, Optional ByVal Reserved2 As Object = Nothing, Optional ByVal Reserved3 As Object = Nothing, Optional ByVal RecordSetType As SAFTypeLib.SAFRecordSetType = SAFTypeLib.SAFRecordSetType.rsSnapshot) As SAFTypeLib.ISAFObject Implements SAFTypeLib.ISAFApplication.InitObject
      Using reader As MySqlDataReader = Command(ToMariaDB(SQL)).ExecuteReader()
         Return New SAFRecordSet(Me, reader)
      End Using
   End Function

   ''' <summary>The option's value for that user (0 for the company's own options), or
   ''' DefaultValue where no row is set.</summary>
   Public Function GetUserOption(ByVal UserID As Integer, ByVal Section As String, ByVal Key As String, ByVal DefaultValue As Object, Optional ByVal Flag As Boolean = False) As Object Implements SAFTypeLib.ISAFConnect.GetUserOption
      Dim query As MySqlCommand = Command("select OptionValue from SAFOptions where UserID=@UserID and Section=@Section and OptionKey=@OptionKey")
      query.Parameters.AddWithValue("@UserID", UserID)
      query.Parameters.AddWithValue("@Section", Section)
      query.Parameters.AddWithValue("@OptionKey", Key)
      Dim value As Object = query.ExecuteScalar()
      Return If(value Is Nothing, DefaultValue, value)
   End Function

   Public Function GetOption(ByVal OwnerID As Integer, ByVal Section As String, ByVal Key As String, ByVal DefaultValue As Object, Optional ByVal Flag As Boolean = False) As Object Implements SAFTypeLib.ISAFConnect.GetOption
      Return GetUserOption(OwnerID, Section, Key, DefaultValue, Flag)
   End Function

   ''' <summary>The term in the user's language; a term not in the table comes back as it is.</summary>
   Public Function Translate(ByVal Term As String, Optional ByVal FromLanguage As SAFTypeLib.SAFLanguageEnum = SAFTypeLib.SAFLanguageEnum.lngdefault, Optional ByVal ToLanguage As SAFTypeLib.SAFLanguageEnum = SAFTypeLib.SAFLanguageEnum.lngCurrent) As String Implements SAFTypeLib.ISAFApplication.Translate
      Return If(mTerms.ContainsKey(Term), mTerms(Term), Term)
   End Function

End Class

''' <summary>A record set whose rows are all read when it is made. NULL comes back as DBNull.</summary>
Public Class SAFRecordSet
   Implements SAFTypeLib.ISAFObject, SAFTypeLib.ISAFFields

   Private ReadOnly mConnect As SAFConnect
   Private ReadOnly mFields As New List(Of SAFField)
   Private ReadOnly mRows As New List(Of Object())
   Private mPosition As Integer

   Friend Sub New(ByVal Connect As SAFConnect, ByVal Reader As MySqlDataReader)
      mConnect = Connect
      For i As Integer = 0 To Reader.FieldCount - 1
         mFields.Add(New SAFField(Reader.GetName(i), Reader.GetDataTypeName(i)))
      Next
      While Reader.Read()
         Dim values(Reader.FieldCount - 1) As Object
         Reader.GetValues(values)
         mRows.Add(values)
      End While
   End Sub

   Public ReadOnly Property SAFConnect As SAFTypeLib.ISAFConnect Implements SAFTypeLib.ISAFObject.SAFConnect
      Get
         Return mConnect
      End Get
   End Property

   Public ReadOnly Property EOF As Boolean Implements SAFTypeLib.ISAFObject.EOF
      Get
         Return mPosition >= mRows.Count
      End Get
   End Property

   Public ReadOnly Property RecordCount As Integer Implements SAFTypeLib.ISAFObject.RecordCount
      Get
         Return mRows.Count
      End Get
   End Property

   Public Property Filter As String = "" Implements SAFTypeLib.ISAFObject.Filter

   Public Sub NextRec() Implements SAFTypeLib.ISAFObject.NextRec
      mPosition += 1
   End Sub

   ''' <summary>The index of the first column of that name, ignoring case.</summary>
   Private Function IndexOf(ByVal Name As String) As Integer
      Dim index As Integer = mFields.FindIndex(Function(f) String.Equals(f.Name, Name, StringComparison.OrdinalIgnoreCase))
      If index < 0 Then Throw New ArgumentException("No column " & Name)
      Return index
   End Function

   Public ReadOnly Property Field(ByVal Name As String) As Object Implements SAFTypeLib.ISAFObject.Field
      Get
         Return mRows(mPosition)(IndexOf(Name))
      End Get
   End Property

   Public ReadOnly Property Fields As SAFTypeLib.ISAFFields Implements SAFTypeLib.ISAFObject.Fields
      Get
         Return Me
      End Get
   End Property

   Public ReadOnly Property Item(ByVal Name As String) As SAFTypeLib.ISAFField Implements SAFTypeLib.ISAFFields.Item
      Get
         Return mFields(IndexOf(Name))
      End Get
   End Property

   Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
      Return mFields.GetEnumerator()
   End Function

End Class

Public Class SAFField
   Implements SAFTypeLib.ISAFField

   Friend Sub New(ByVal Name As String, ByVal DataTypeName As String)
      Me.Name = Name
      Select Case DataTypeName.ToUpperInvariant()
         Case "DECIMAL" : FType = SAFTypeLib.SAFDataType.sdtMoney
         Case "TEXT", "TINYTEXT", "MEDIUMTEXT", "LONGTEXT" : FType = SAFTypeLib.SAFDataType.sdtMemo
         Case "CHAR", "VARCHAR" : FType = SAFTypeLib.SAFDataType.sdtText
         Case Else : FType = SAFTypeLib.SAFDataType.sdtOther
      End Select
   End Sub

   Public ReadOnly Property Name As String Implements SAFTypeLib.ISAFField.Name
   Public ReadOnly Property FType As SAFTypeLib.SAFDataType Implements SAFTypeLib.ISAFField.FType

End Class
