' Stands in for the program's platform assembly: the data-manager base (DataManagerBase).
Imports System.Text.RegularExpressions
Imports System.Web.Script.Serialization

Namespace DataManagerBase

    Public MustInherit Class cBaseDataManager
        ' The number inside "(UDFn)" of a text such as "Department (UDF3)", or "" when there is none.
        Public Shared Function ParseUDFText(s As String) As String
            Dim m As Match = Regex.Match(If(s, ""), "\(UDF(\d+)\)", RegexOptions.IgnoreCase)
            Return If(m.Success, m.Groups(1).Value, "")
        End Function
    End Class

    Public Module modDataManagerEnums
        Public Enum DATAMANAGER_TYPE
            API_DATA_MANAGER
        End Enum

        Public Enum LISTS
            UDFS
        End Enum
    End Module

    Public Module modDataManagerSettingsJson
        ' Reads a JSON object that maps a server personnel column to a user field name or to a text with "(UDFn)".
        Public Function ParseCustomFieldsToHashtable(sJson As String) As Hashtable
            Dim ht As New Hashtable
            If String.IsNullOrWhiteSpace(sJson) Then Return ht
            Dim dic As Dictionary(Of String, Object) = New JavaScriptSerializer().Deserialize(Of Dictionary(Of String, Object))(sJson)
            For Each kv As KeyValuePair(Of String, Object) In dic
                ht(kv.Key) = If(kv.Value Is Nothing, "", kv.Value.ToString)
            Next
            Return ht
        End Function
    End Module

End Namespace
