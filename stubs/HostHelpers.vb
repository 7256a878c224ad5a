' Stand-in for the host program: its helper modules and the params collection, with only the
' members that TSDExp.vb calls.

Namespace Mellaria.SAF.VB6Helper

   ''' <summary>A collection of values by key; keys ignore case, and a missing key gives Nothing.</summary>
   Public Class SAFParams
      Implements SAFTypeLib.ISAFParams

      Private ReadOnly mValues As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)

      Default Public Property Item(ByVal Key As String) As Object Implements SAFTypeLib.ISAFParams.Item
         Get
            Dim value As Object = Nothing
            mValues.TryGetValue(Key, value)
            Return value
         End Get
         Set(ByVal Value As Object)
            mValues(Key) = Value
         End Set
      End Property
   End Class

   Public Module VB6Helper

      Public Function CreateParams6() As SAFTypeLib.ISAFParams
         Return New SAFParams
      End Function

      ''' <summary>Sets Value under the key path: each key but the last names a nested collection,
      ''' made where it is missing.</summary>
      Public Sub set_ParamsValue(ByVal Params As SAFTypeLib.ISAFParams, ByVal KeyPath() As String, ByVal Value As Object)
         For i As Integer = 0 To KeyPath.Length - 2
            If Params(KeyPath(i)) Is Nothing Then Params(KeyPath(i)) = CreateParams6()
            Params = Params(KeyPath(i))
         Next
         Params(KeyPath(KeyPath.Length - 1)) = Value
      End Sub

      ''' <summary>VB6's Format for numbers in the current culture: "0.00" gives 12.50, and "." alone
      ''' gives the culture's decimal separator.</summary>
      Public Function Vb6Format(ByVal Expression As Object, ByVal Style As String) As String
         If Style = "." Then Return Globalization.CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator
         Return Format(Expression, Style)
      End Function

   End Module

End Namespace

Namespace Mellaria.SAF.ServFunctions

   Public Class SAFServFunctions

      Public Class UIStrings

         Public Enum safStrings
            str_AllFilesMask
            str_ExpDataError
            msg_FolderNotFound
            str_ErrXML
            msg_OverwriteFile
            msg_ExSuccess
         End Enum

         ''' <summary>The user interface text of ID; DefaultText where the ID has none.</summary>
         Public Shared Function SStr(ByVal ID As safStrings, Optional ByVal DefaultText As String = "") As String
            Select Case ID
               Case safStrings.str_AllFilesMask : Return "All files (*.*)|*.*"
               Case safStrings.str_ExpDataError : Return "Error exporting data"
               Case safStrings.msg_FolderNotFound : Return "Folder not found"
               Case safStrings.str_ErrXML : Return "The XML file does not match its schema"
               Case safStrings.msg_OverwriteFile : Return "The file already exists. Overwrite it?"
               Case safStrings.msg_ExSuccess : Return "Export finished successfully"
            End Select
            Return DefaultText
         End Function

      End Class

   End Class

End Namespace
