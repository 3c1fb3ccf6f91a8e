' Converts rows read from a CCURE source into the local sync model objects (zones, readers, doors,
' timezones and intervals, clearance links and badge activity), and turns a CCURE server reply
' into an activity result code. Each mapper builds external_id by putting GetExternalIDPrefix() in
' front of a CCURE key. Later mappers find already-stored local rows through g_dbConn using those
' same prefixed keys. Referenced objects must therefore be stored before their dependents are
' mapped, because a lookup that finds nothing gives -1 or "-1" rather than failing. Door zones are
' filled in two steps: first copied from stored doors, then overwritten from door-area links.
Imports System.Data.Common
Imports System.Globalization
Imports SoftwareHouse.CrossFire.Common.ClientInterfaceLayer
Imports SoftwareHouse.CrossFire.Common.Core
Imports SoftwareHouse.CrossFire.Common.DataServiceLayer
Imports SoftwareHouse.CrossFire.Common.Events
Imports SoftwareHouse.CrossFire.Common.Objects
Imports SoftwareHouse.CrossFire.Common.ObjectDefinitions
Imports SoftwareHouse.NextGen.Common.SecurityObjectDefinitions
Imports SoftwareHouse.NextGen.Common.SecurityObjects
Imports System.Xml
Imports Ralvaria.DatabaseSync
Imports Ralvaria.Models
Imports Ralvaria.Models.modXPEModelDataTypes
Imports Ralvaria.Utilities
Imports Ralvaria.Utilities.AES
Imports Ralvaria.Utilities.Logging
Imports System.Xml.XPath
Imports System.Xml.Linq
Imports SQLImportDataManagerPlugin
Imports SoftwareHouse.NextGen.Common.LogMessageFormats
Imports System.Threading.Thread
Imports SoftwareHouse.CrossFire.Client.Core
Imports SoftwareHouse.CrossFire.Common.SearchEngineLayer

Partial Public Class CCURE9000DataManager
    Inherits SQLImportDataManagerPlugin.SQLImportDataManager

#Region "Sync"

    ''' <summary>
    ''' Maps a CCURE area row to a zone. external_data is set only when the GUID column parses as a
    ''' Guid, so a DBNull or malformed GUID leaves it unset instead of throwing.
    ''' </summary>
    Private Function MapZoneData(sender As Object, c As Object) As BaseData
        Dim z As New ZoneData
        z.external_id = GetExternalIDPrefix() & c("ObjectID")
        z.name = NullToString(c("Name"), "")
        z.description = NullToString(c("Description"), "")
        Dim g As Guid
        ' Writing back g.ToString stores the Guid in lowercase, hyphenated form, whatever format
        ' the source column used.
        If Guid.TryParse(c("GUID").ToString, g) Then
            z.external_data = g.ToString
        End If
        Return z
    End Function

    ''' <summary>
    ''' Applies the same GUID handling as zones. MapDoorData later resolves a reader's local id from
    ''' this external_id.
    ''' </summary>
    Private Function MapReaderData(sender As Object, c As Object) As BaseData
        Dim r As New ReaderData
        r.external_id = GetExternalIDPrefix() & c("ObjectID")
        r.name = NullToString(c("Name"), "")
        Dim g As Guid
        If Guid.TryParse(c("GUID").ToString, g) Then r.external_data = g.ToString
        Return r
    End Function

    ''' <summary>
    ''' Both ids are resolved against external_id in users and groups through the caller's
    ''' connection and transaction, so rows inserted earlier in the same transaction are found. If a
    ''' person or clearance is not stored yet, the id is -1.
    ''' </summary>
    Private Function MapGroupsUsersData(sender As Object, gur As Object, conn As DbConnection _
        , trans As DbTransaction) As BaseData
        Dim grp As New GroupUserData
        grp.external_id = GetExternalIDPrefix() & gur("ObjectID")
        grp.external_data = GetExternalIDPrefix() & gur("PersonnelID")
        grp.external_data_2 = GetExternalIDPrefix() & gur("ClearanceID")
        ' In CCURE, a badge is related to a personnel only. Users=Badges
        grp.user_id = g_dbConn.GetIDFromField(GetExternalIDPrefix() & gur("PersonnelID"), "users", "external_id", -1, False, conn, trans)
        grp.group_id = g_dbConn.GetIDFromField(GetExternalIDPrefix() & gur("ClearanceID"), "groups", "external_id", -1, False, conn, trans)
        Return grp
    End Function

    ''' <summary>
    ''' sDirection keeps its incoming value when the XML has no Direction child. Otherwise it takes
    ''' the value of the first such child. Malformed XmlMessage text makes XElement.Parse throw.
    ''' </summary>
    Private Sub GetJournalDirection(journalObj As Object, ByRef sDirection As String)
        Dim journalXml As XElement = XElement.Parse(journalObj("XmlMessage").ToString())

        If (journalXml.Elements("Direction").Any()) Then
            sDirection = journalXml.Elements("Direction").Value
        End If
    End Sub

    ''' <summary>
    ''' Returns Nothing to skip the journal row in two cases: it repeats an activity already stored
    ''' for the same user and timestamp, or its single matching door has no zone.
    ''' </summary>
    Private Function MapActivityData(sender As Object, j As Object, conn As DbConnection _
        , trans As DbTransaction) As BaseData
        Dim activityData = New BadgeActivityData()
        Dim doors As DataRowCollection
        Dim door As DataRow
        Dim zone1ID, zone2ID As Integer
        Dim sDirection = ""

        GetJournalDirection(j, sDirection)

        ' This leaves times in local and must be converted in system tz 
        activityData.timestamp = CDate(j("MessageUTC"))
        activityData.external_id = GetExternalIDPrefix & j("GUID").ToString ' Don't send the record ID it could get reused by the database engine.
        ' Setting the kind to Unspecified drops any Local or UTC marking that CDate produced, so
        ' the value carries no offset information onward.
        activityData.timestamp = DateTime.SpecifyKind(activityData.timestamp, DateTimeKind.Unspecified)  'UGNHW-241
        ' Only an exact "Card Admitted" LogType counts as granted. Any other text, or a null
        ' LogType, gives False.
        activityData.entry_granted = IIf(NullToString(j("LogType"), "") = "Card Admitted", True, False)
        activityData.notes = NullToString(j("LogType"), "")
        activityData.user_name = NullToString(j("PrimaryObjectName"), "")
        Dim primaryObjId As String = j("PrimaryObjectIdentity").ToString
        ' Badge activity matches users on external_data (the bare GUID), while group membership
        ' matches on external_id; -1 means no user.
        activityData.user_id = g_dbConn.GetIDFromField(primaryObjId, "users", "external_data", -1, True, conn, trans)
        activityData.external_data = GetExternalIDPrefix & j("PrimaryObjectIdentity").ToString
        activityData.full_text = j("XmlMessage") 'Activity message in XML.

        ' The duplicate check runs only for matched users. The format keeps up to seven fractional
        ' digits and drops trailing zeros, so 12:00:00.5000000 becomes '…12:00:00.5'. When no user
        ' matched, no check is made.
        If activityData.user_id <> -1 Then
            Dim strSQL As String = "select id from badge_activities where user_id=" & activityData.user_id & " AND timestamp='" & activityData.timestamp.ToString("yyyy-MM-dd HH:mm:ss.FFFFFFF", CultureInfo.InvariantCulture) & "'"
            Dim activityID As Integer = 0
            activityID = g_dbConn.ExecuteScalarQuery(strSQL, "", conn, trans)

            If activityID > 0 Then
                Return Nothing
            End If
        End If

        ' Find the correct door
#Region "Zones"
        ' Matches doors on external_data, which MapDoorData fills with prefix plus the door GUID.
        ' Apostrophes are doubled for the SQL literal. Unlike the other lookups here, this query
        ' passes no connection or transaction.
        doors = g_dbConn.GetDataRowsBySQL("SELECT id, zone_1_id, zone_2_id FROM doors WHERE external_data = '" & (GetExternalIDPrefix() & j("SecondaryObjectIdentity").ToString).Replace("'", "''") & "'", Nothing, Nothing)

        If Not (doors Is Nothing) Then
            ' With zero or several matching doors, door_id and the zones stay unset and the
            ' activity is still returned.
            If doors.Count = 1 Then
                door = doors.Item(0)
                activityData.door_id = NullToInt(door("id"), -1)
                zone1ID = NullToInt(door("zone_1_id"), -1)
                zone2ID = NullToInt(door("zone_2_id"), -1)

                ' Must have at least 1 zones linked to it.
                If zone1ID = -1 And zone2ID = -1 Then
                    Return Nothing
                End If

                ' Assign zones to correct direction.
                If activityData.door_id > 0 Then
                    ' An empty direction is logged, and the activity is kept without start or end
                    ' zones.
                    If String.IsNullOrEmpty(sDirection) Then
                        RaiseLoggedEvent(sender, "No direction associated with journal entry, so cannot properly map zone.", LOG_TYPE.Info)
                    ElseIf sDirection = "OutDirection" Then
                        'UGNHW-278 starts
                        activityData.zone_end_id = zone1ID
                        activityData.zone_start_id = zone2ID
                        'UGNHW-278 ends
                    Else
                        'UGNHW-278 starts
                        activityData.zone_start_id = zone1ID
                        activityData.zone_end_id = zone2ID
                        'UGNHW-278 ends
                    End If
                End If

            End If
        End If
#End Region
        Return activityData
    End Function

    ''' <summary>
    ''' StartTime and DurationTime are read as TimeSpan tick counts added to a fixed base date. For
    ''' example, StartTime 324000000000 (9 h) gives start 09:00, and DurationTime 288000000000 (8 h)
    ''' gives end 17:00. A duration that passes midnight puts end_time on the next day. A
    ''' non-numeric value makes CLng throw.
    ''' </summary>
    Private Function MapTimezoneIntervalData(sender As Object, ccureInterval As Object, conn As DbConnection _
        , trans As DbTransaction) As BaseData
        Dim tzi As New TimezoneIntervalData

        tzi.external_id = GetExternalIDPrefix() & ccureInterval("ObjectID")
        tzi.timezone_id = g_dbConn.GetIDFromField(NullToString(GetExternalIDPrefix() & ccureInterval("ScheduleID"), ""), "timezones", "external_id", -1, False, conn, trans)

        tzi.sunday = NullToBoolean(ccureInterval("Sunday"))
        tzi.monday = NullToBoolean(ccureInterval("Monday"))
        tzi.tuesday = NullToBoolean(ccureInterval("Tuesday"))
        tzi.wednesday = NullToBoolean(ccureInterval("Wednesday"))
        tzi.thursday = NullToBoolean(ccureInterval("Thursday"))
        tzi.friday = NullToBoolean(ccureInterval("Friday"))
        tzi.saturday = NullToBoolean(ccureInterval("Saturday"))
        Dim tst As String = NullToString(ccureInterval("StartTime"), "")
        Dim tdt As String = NullToString(ccureInterval("DurationTime"), "")
        If String.IsNullOrEmpty(tst) = False Then
            tzi.start_time = New DateTime(1970, 1, 1) + New TimeSpan(CLng(tst))
        End If
        ' When StartTime is empty, end_time is computed from start_time's default value.
        If String.IsNullOrEmpty(tdt) = False Then
            tzi.end_time = tzi.start_time + New TimeSpan(CLng(tdt))
        End If
        Return tzi
    End Function

    Private Function MapTimezoneData(sender As Object, ccureTimezone As Object) As BaseData
        Dim tz As New TimezoneData
        tz.external_id = GetExternalIDPrefix() & ccureTimezone("ObjectID")
        tz.name = NullToString(ccureTimezone("Name"), "")
        Return tz
    End Function

    ''' <summary>
    ''' Zones are copied from the stored door with the same external_id, so a resync keeps the
    ''' current zones until MapDoorAreaData replaces them. A new door gets -1. Reader ids come from
    ''' readers synced earlier, and none of these lookups use a transaction.
    ''' </summary>
    Private Function MapDoorData(sender As Object, ccureDoor As DataRow, conn As DbConnection) As BaseData
        Dim door As New DoorData

        door.external_id = GetExternalIDPrefix() & ccureDoor("ObjectID")
        ' This prefixed GUID is the key MapActivityData matches a journal's
        ' SecondaryObjectIdentity against.
        If ccureDoor("GUID") Is DBNull.Value = False Then
            door.external_data = GetExternalIDPrefix() & ccureDoor("GUID").ToString
        End If
        door.zone_1_id = g_dbConn.GetFieldFromField(door.external_id, "doors", "zone_1_id", -1, conn, Nothing)
        door.zone_2_id = g_dbConn.GetFieldFromField(door.external_id, "doors", "zone_2_id", -1, conn, Nothing)
        door.external_entry_reader_id = g_dbConn.GetIDFromField(NullToString(GetExternalIDPrefix() & ccureDoor("InReaderID"), ""), "readers", "external_id", -1, False, conn)
        door.external_exit_reader_id = g_dbConn.GetIDFromField(NullToString(GetExternalIDPrefix() & ccureDoor("OutReaderID"), ""), "readers", "external_id", -1, False, conn)
        door.name = NullToString(ccureDoor("Name"), "")
        Return door
    End Function

    ''' <summary>
    ''' A null source gives a null result. Otherwise the prefixed FieldName becomes external_id and
    ''' FieldCaption becomes the name.
    ''' </summary>
    Private Function MapUDFData(sender As Object, d As CoreDSO) As BaseData
        Dim u As UDFData = Nothing

        If Not (d Is Nothing) Then
            u = New UDFData()
            u.external_id = GetExternalIDPrefix() & d("FieldName")
            u.name = d("FieldCaption")
        End If

        Return u
    End Function

    ''' <summary>
    ''' Updates the in-memory door list in place. Rows with a null DoorID, AreaID or LinkType are
    ''' ignored. Only the first door whose external_id matches is changed before returning, and no
    ''' change is made if none matches.
    ''' </summary>
    Private Sub MapDoorAreaData(sender As Object, ccureDoorArea As DataRow, conn As DbConnection, ByRef lstDoorData As List(Of BaseData))
        If ccureDoorArea("DoorID") Is DBNull.Value = False AndAlso
            ccureDoorArea("AreaID") Is DBNull.Value = False AndAlso
            ccureDoorArea("LinkType") Is DBNull.Value = False Then
            For Each d As DoorData In lstDoorData
                If d.external_id = GetExternalIDPrefix() & ccureDoorArea("DoorID") Then
                    ' LinkType. 1 = Zone1Zone2Dual, 2 = Zone1Only, 3 = Zone2Only
                    If ccureDoorArea("LinkType") = 1 OrElse ccureDoorArea("LinkType") = 3 Then
                        d.zone_2_id = g_dbConn.GetIDFromField(GetExternalIDPrefix() & ccureDoorArea("AreaID"), "zones", "external_id", -1, False, conn, Nothing)
                    Else
                        d.zone_1_id = g_dbConn.GetIDFromField(GetExternalIDPrefix() & ccureDoorArea("AreaID"), "zones", "external_id", -1, False, conn, Nothing)
                    End If
                    Exit Sub
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' The reader values are local reader ids that MapDoorData stored on the door row, returned
    ''' here as strings. gr1 and gr2 are assigned only when the matching reader exists, so the
    ''' caller must handle them being left as passed in.
    ''' </summary>
    Private Sub MapGroupsReadersData(sender As Object, ccureClearanceDoor As DataRow, conn As DbConnection, trans As DbTransaction, ByRef gr1 As GroupReaderData, ByRef gr2 As GroupReaderData)
        Dim reader1 As String
        Dim reader2 As String
        Dim externalID As String = GetExternalIDPrefix() & ccureClearanceDoor("ClearanceID") & ":" & ccureClearanceDoor("DoorID")
        Dim doorExternalID As String = GetExternalIDPrefix() & ccureClearanceDoor("DoorID")
        reader1 = g_dbConn.GetFieldFromField(doorExternalID, "doors", "external_entry_reader_id", -1, conn, trans)
        reader2 = g_dbConn.GetFieldFromField(doorExternalID, "doors", "external_exit_reader_id", -1, conn, trans)
        Dim groupID As Integer = g_dbConn.GetIDFromField(GetExternalIDPrefix() & ccureClearanceDoor("ClearanceID"), "groups", "external_id", -1, False, conn, trans)
        'Get office hours timezone (in CLEARANCEDOORS)
        Dim officeHoursTimezoneId = -1
        ' Without a ScheduleID column, the group-reader links carry timezone -1.
        If ccureClearanceDoor.Table.Columns.Contains("ScheduleID") Then
            officeHoursTimezoneId = g_dbConn.GetIDFromField(GetExternalIDPrefix() & ccureClearanceDoor("ScheduleID"), "timezones", "external_id", -1, False, conn, trans)
        End If


        If String.IsNullOrEmpty(reader1) = False AndAlso reader1 <> "-1" Then 'Reader IDs are truncated to 30chars at HWmodule.
            gr1 = New GroupReaderData
            ' externalID already starts with the prefix, so the prefix appears twice. For example,
            ' prefix "P", clearance 5, door 7, reader 12 and timezone 3 give "PP5:7:12:3".
            gr1.external_id = GetExternalIDPrefix() & externalID & ":" & reader1 & ":" & officeHoursTimezoneId
            gr1.timezone_id = officeHoursTimezoneId
            gr1.group_id = groupID
            gr1.reader_id = reader1
        End If

        If String.IsNullOrEmpty(reader2) = False AndAlso reader2 <> "-1" Then
            gr2 = New GroupReaderData
            gr2.external_id = GetExternalIDPrefix() & externalID & ":" & reader2 & ":" & officeHoursTimezoneId
            gr2.timezone_id = officeHoursTimezoneId
            gr2.group_id = groupID
            gr2.reader_id = reader2
        End If
    End Sub

    ''' <summary>
    ''' Grants the clearance only the door's zone 2. A door with no stored zone 2 gives Nothing. The
    ''' clearance:door key means one record per clearance-door pair.
    ''' </summary>
    Private Function MapGroupsZonesData(sender As Object, ccureClearanceDoor As DataRow, conn As DbConnection,
                                        trans As DbTransaction) As BaseData
        Dim gz As New GroupZoneData
        Dim zone As String

        gz.external_id = GetExternalIDPrefix() & ccureClearanceDoor("ClearanceID") & ":" & ccureClearanceDoor("DoorID")

        zone = g_dbConn.GetFieldFromField(GetExternalIDPrefix() & ccureClearanceDoor("DoorID").ToString, "doors", "zone_2_id", -1, conn, trans)
        If String.IsNullOrEmpty(zone) OrElse zone = "-1" Then
            Return Nothing
        Else
            gz.zone_id = zone
            gz.group_id = g_dbConn.GetIDFromField(GetExternalIDPrefix() & ccureClearanceDoor("ClearanceID"), "groups", "external_id", -1, False, conn, trans)
        End If
        Return gz
    End Function

#End Region

    ''' <summary>
    ''' Processes the result returned from the CCURE server.
    ''' </summary>
    ''' <param name="result">The results generated</param>
    ''' <returns>Success or error status</returns>
    Private Function ProcessCCUREServerResult(result As ServerResult, ByRef sErr As String) As ACTIVITY_RESULT
        ' The result starts as success. A fault sets connection error, or retry for a
        ' communication-error resource id or fault code 0.
        Dim mRes As ACTIVITY_RESULT = ACTIVITY_RESULT.ACTIVITY_RESULT_SUCCESS

        If Not (result.Fault Is Nothing) Then
            mRes = ACTIVITY_RESULT.ACTIVITY_RESULT_CONNECTION_ERROR
            If (result.Fault.ResourceId = "COMMUNICATION_ERROR_OCCURED") _
                Or (result.Fault.FaultCode = 0) Then
                mRes = ACTIVITY_RESULT.ACTIVITY_RESULT_RETRY
            End If
            sErr = "Fault in sending activity: " & result.Fault.FaultCode & " - " & result.Fault.Message
        End If

        ' The exception branch runs after the fault branch, so its status replaces the fault
        ' status. Its text is appended right after any fault message, with no separator.
        If Not result.Exception Is Nothing Then
            mRes = ACTIVITY_RESULT.ACTIVITY_RESULT_CONNECTION_ERROR
            If result.Exception.Message = "System error." Then
                mRes = ACTIVITY_RESULT.ACTIVITY_RESULT_RETRY
            End If
            sErr &= "Error in sending activity: " & GetExceptionText(result.Exception)
        End If

        Return mRes
    End Function

End Class
