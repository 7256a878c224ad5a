' Plays the host's part and no more: opens the stand-in connection, loads the plug-in through
' ISAFImportExportNET and exports the documents selected on the command line.
' Usage: TSDExample.exe ID [ID ...] OutputFile

Module Program

   ''' <summary>The host's messages on the console: a Yes/No question reads y or n.</summary>
   Private Class ConsoleCallback
      Implements ISAFCallback

      Public Sub Notify(ByVal ID As Integer, ByVal Notify As enuSAFNotifies, ByVal Param1 As Object, ByVal Param2 As Object) Implements ISAFCallback.Notify
      End Sub

      Public Function MsgBox(ByVal ID As Integer, ByVal Prompt As String, ByVal Buttons As SAFMsgBoxStyle) As SAFMsgBoxResult Implements ISAFCallback.MsgBox
         Console.WriteLine(Prompt)
         If (Buttons And SAFMsgBoxStyle.vbYesNo) = 0 Then Return SAFMsgBoxResult.vbOK
         Console.Write("(y/n) ")
         Return If(Console.ReadLine() = "y", SAFMsgBoxResult.vbYes, SAFMsgBoxResult.vbNo)
      End Function
   End Class

   Function Main(ByVal args() As String) As Integer
      If args.Length < 2 Then
         Console.WriteLine("Usage: TSDExample.exe ID [ID ...] OutputFile")
         Return 2
      End If
      Dim ids(args.Length - 2) As Object
      Array.Copy(args, ids, ids.Length)
      ' One document is handed on as a number, several as an array.
      Dim selection As Object = If(ids.Length = 1, CInt(ids(0)), ids)

      Dim connect As New SAFConnect()
      Dim documents As ISAFObject = connect.Parent.InitObject("select ID from WPTSD_15")
      Dim plugin As ISAFImportExportNET = New Mellaria.SAF.SAFTSDExpNET.TSDExp()
      plugin.Callback = New ConsoleCallback()
      If plugin.SetOptions(documents, selection) Then plugin.ExportData(documents, selection, args(args.Length - 1))
      Return 0
   End Function

End Module
