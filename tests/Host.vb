''' <summary>Plays the host for the tests as example/Program.vb does: the sample database made anew,
''' the plug-in created and driven through ISAFImportExportNET, and a callback that keeps the
''' messages and answers a Yes/No question with Answer.</summary>
Public Class Host
   Implements ISAFCallback

   Public ReadOnly Messages As New List(Of String)
   Public Answer As SAFMsgBoxResult = SAFMsgBoxResult.vbYes
   Public ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), "tsdexp-test-" & Guid.NewGuid().ToString("N"))

   Public Sub New()
      Directory.CreateDirectory(Folder)
      Dim start As New ProcessStartInfo("bash", "tsddb.sh sample.sql") With {.WorkingDirectory = AppDomain.CurrentDomain.BaseDirectory, .UseShellExecute = False}
      Using script As Process = Process.Start(start)
         script.WaitForExit()
         Assert.Equal(0, script.ExitCode)
      End Using
   End Sub

   ''' <summary>Runs SQL on the database with Values as @p0, @p1, ... and gives the first value back.</summary>
   Public Function Sql(ByVal Text As String, ParamArray Values() As Object) As Object
      Using connection As New MySqlConnection(SAFConnect.DefaultConnectionString)
         connection.Open()
         Dim command As New MySqlCommand(Text, connection)
         For i As Integer = 0 To Values.Length - 1
            command.Parameters.AddWithValue("@p" & i, Values(i))
         Next
         Return command.ExecuteScalar()
      End Using
   End Function

   Public Sub SetOption(ByVal Key As String, ByVal Value As String)
      Sql("update SAFOptions set OptionValue=@p0 where OptionKey=@p1", Value, Key)
   End Sub

   Public Function Export(ByVal Selection As Object, ByVal FileName As String, Optional ByVal WithCallback As Boolean = True) As ISAFImportExportNET
      Dim documents As ISAFObject = New SAFConnect().Parent.InitObject("select ID from WPTSD_15")
      Dim plugin As ISAFImportExportNET = New Mellaria.SAF.SAFTSDExpNET.TSDExp()
      If WithCallback Then plugin.Callback = Me
      plugin.SetOptions(documents, Selection)
      plugin.ExportData(documents, Selection, Path.Combine(Folder, FileName))
      Return plugin
   End Function

   ''' <summary>The text of the first node at each path under the root of the XML file.</summary>
   Public Function Values(ByVal FileName As String, ParamArray Paths() As String) As String
      Dim document As New XmlDocument()
      document.Load(Path.Combine(Folder, FileName))
      Return String.Join("|", Paths.Select(Function(p) document.DocumentElement.SelectSingleNode(p)?.InnerText))
   End Function

   Public Sub Notify(ByVal ID As Integer, ByVal Notify As enuSAFNotifies, ByVal Param1 As Object, ByVal Param2 As Object) Implements ISAFCallback.Notify
   End Sub

   Public Function MsgBox(ByVal ID As Integer, ByVal Prompt As String, ByVal Buttons As SAFMsgBoxStyle) As SAFMsgBoxResult Implements ISAFCallback.MsgBox
      Messages.Add(Prompt)
      Return If((Buttons And SAFMsgBoxStyle.vbYesNo) = 0, SAFMsgBoxResult.vbOK, Answer)
   End Function

End Class
