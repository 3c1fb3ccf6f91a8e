' Maps CCURE data into the import models: a personnel row into UserData, and a door journal event
' into either a last-zone record or a badge activity. MapUserData also hands back an optional
' badge built from a custom column (through lstUDFBadges) and an optional portrait (through pic)
' via ByRef parameters. Both journal mappers find the door in the local doors table by prefixed
' GUID and pick zones from the event's direction messages, with OutDirection pointing to zone 1 in
' both. Any error other than cancellation is logged and yields Nothing or partly filled data,
' while OperationCanceledException is rethrown so cancellation reaches the caller.
Imports Ralvaria.Utilities.modGeneral
Imports Ralvaria.Models
Imports SQLImportDataManagerPlugin
Imports Ralvaria.Utilities
Imports Ralvaria.Utilities.Logging
Imports System.Windows.Forms
Imports System.Data.Common
Imports System.Data.SqlClient
Imports SoftwareHouse.NextGen.Common.SecurityObjectDefinitions
Imports SoftwareHouse.NextGen.Common.SecurityObjects
Imports SoftwareHouse.CrossFire.Common.Objects
Imports SoftwareHouse.CrossFire.Common.ObjectDefinitions
Imports SoftwareHouse.CrossFire.Common.Core
Imports SoftwareHouse.CrossFire.Common.ClientInterfaceLayer
Imports SoftwareHouse.CrossFire.Common.DataServiceLayer
Imports SoftwareHouse.CrossFire.Common.EventServer
Imports System.Globalization


Partial Public Class CCURE9000DataManager
    Inherits SQLImportDataManager


    ''' <summary>
    ''' Builds one UserData from the row-like object p, indexed by source column names. It may
    ''' append to lstUDFBadges (created on demand) and may replace pic with a new PictureData. A
    ''' Nothing lstVisitorPersonnelTypes makes it query CCURE for the personnel type.
    ''' </summary>
    Private Function MapUserData(ByVal sender As Object, ByVal p As Object,
                                 ByRef lstUDFBadges As List(Of BaseData),
                                 ByRef lstUDFBadgesRemoved As List(Of BaseData),
                                 ByRef pic As PictureData,
                                 lstVisitorPersonnelTypes As List(Of Integer)) As UserData
        Dim userData As New UserData()

        ' The external id is the prefix followed by ObjectID, so prefix "P" and ObjectID 7012 give
        ' "P7012". The additional badge below builds on this value.
        userData.external_id = GetExternalIDPrefix() & NullToString(p("ObjectID"), "")
        ' active is the inverse of DISABLED, and a null DISABLED counts as enabled.
        userData.active = Not NullToBool(p("DISABLED"), False)
        userData.first_name = NullToString(p("FirstName"), "")
        userData.last_name = NullToString(p("LastName"), "")
        Dim guidData As Guid
        ' A DBNull GUID turns into empty text and fails TryParse, which leaves external_data
        ' unset. A parsed value is stored in the standard lowercase hyphenated form.
        If Guid.TryParse(p("GUID").ToString, guidData) Then
            userData.external_data = guidData.ToString
        End If

        userData.mi = NullToString(p("MiddleName"), "")
        'Moved the below code to top to resolve the user field mapping.
        If m_bUsePersonnelTypeForCompany Then
            userData.external_data_2 = NullToString(p("PersonnelTypeID"), "")
        End If

        If m_bMapVisitorFields Then
            If lstVisitorPersonnelTypes IsNot Nothing Then
                ' A null PersonnelTypeID becomes -1, so the user is a visitor only if the list
                ' holds that type's id.
                userData.is_visitor = lstVisitorPersonnelTypes.Contains(NullToInteger(p("PersonnelTypeID"), -1))
            Else
                'fix for CCUC-2134 get lstVisitorPersonnelTypes from CCURE if resync data is called before calling get userlast zone data
                Dim personnelTypeObj As Object = ClientServerConnection.Instance().FindObject(GetType(PersonnelType), "ObjectID=?", NullToInteger(p("PersonnelTypeID"), -1))
                ' If the personnel type is not found (a null PersonnelTypeID becomes -1),
                ' is_visitor keeps its default.
                If personnelTypeObj IsNot Nothing Then
                    Dim oPersonnelType As PersonnelType = personnelTypeObj
                    userData.is_visitor = oPersonnelType.CanBeVisitor
                End If
            End If
            userData.is_host = NullToBoolean(p("CanHost"))
            ' Only the host flag is taken from the row here. host_id is just set to -1.
            userData.host_id = -1
        End If


        'try/catch on UDF loading to correct CCUC-76
        Dim htCustomFields As New Hashtable
        ' A failure while applying custom fields is logged and the user is still returned. Entries
        ' added to htCustomFields before the failure are still attached at the assignment below.
        Try
            If m_CustomUserFields IsNot Nothing AndAlso m_CustomUserFields.Count > 0 Then
                ' Each key is a source column, and its value names the target. Targets containing
                ' "(UDF" go into htCustomFields under the parsed UDF number. Any other target is
                ' passed by name to SetUserCustomField and set on userData.
                For Each key As String In m_CustomUserFields.Keys
                    Dim ccuUDF As String = CStr(m_CustomUserFields(key))

                    If Not String.IsNullOrEmpty(key) AndAlso Not String.IsNullOrEmpty(ccuUDF) Then

                        If ccuUDF.Contains("(UDF") Then
                            Dim xpeUDFMatch As String = DataManagerBase.cBaseDataManager.ParseUDFText(ccuUDF)
                            If Not String.IsNullOrEmpty(xpeUDFMatch) Then
                                'there is a match, let's see what it does.
                                Dim udfID As Integer = -1
                                Integer.TryParse(xpeUDFMatch, udfID)

                                Dim strvalue As Object = NullToString(p(key), "")
                                If strvalue IsNot Nothing Then
                                    htCustomFields(udfID) = strvalue.ToString
                                End If
                            End If
                        Else
                            Dim objData As Object = NullToString(p(key), "")
                            If objData IsNot Nothing Then

                                SetUserCustomField(GetType(UserData), userData, ccuUDF, objData.ToString)
                            End If
                        End If
                    End If
                Next
            End If

        Catch ex As OperationCanceledException
            Throw ex

        Catch ex As Exception
            RaiseLoggedEvent(sender, "Failed to set Custom field for user: " & userData.first_name & " " & userData.last_name, LOG_TYPE.ERR)
            'For this failure, we should not fail finish the user config.
            'Just keep user's UDFs to NULL
        End Try

        ' The additional badge's external id is the prefix plus userData.external_id, which
        ' already starts with the prefix, then "_" and the column name. Prefix "P", ObjectID 7 and
        ' column "Badge2" give "PP7_Badge2".
        If Not String.IsNullOrWhiteSpace(m_sAdditionalUDFForBadge) Then
            Dim badgeData As New BadgeData()
            badgeData.external_id = GetExternalIDPrefix() & userData.external_id & "_" & m_sAdditionalUDFForBadge
            badgeData.external_data = userData.external_id
            If lstUDFBadges Is Nothing Then lstUDFBadges = New List(Of BaseData)
            ' The badge is marked invalid with the text "User Disabled" whenever the user row is
            ' disabled.
            If NullToBool(p("DISABLED"), False) Then
                badgeData.invalid = "User Disabled"
            Else
                badgeData.invalid = ""
            End If

            badgeData.badge_no = NullToString(p(m_sAdditionalUDFForBadge), "")
            ' Users with a blank value in the extra badge column get no badge at all.
            If Not String.IsNullOrWhiteSpace(badgeData.badge_no) Then
                lstUDFBadges.Add(badgeData)
            End If
        End If

        'handle m_sInnometriksFieldToMap
        If Not String.IsNullOrWhiteSpace(m_sInnometriksFieldToMap) Then
            Dim fieldData As Object = NullToString(p(m_sInnometriksFieldToMap), "")
            If fieldData IsNot Nothing AndAlso Not String.IsNullOrEmpty(fieldData.ToString) Then
                ' m_htUDFs is shared, so the UDF id for the mapped field is read under m_oUDFLock.
                SyncLock m_oUDFLock
                    htCustomFields(m_htUDFs(GetExternalIDPrefix() & "InnometriksFieldToMap")) = fieldData.ToString
                End SyncLock
            End If
        End If

        'copy over created hastable
        userData.htCustomFields = htCustomFields

        ' guid keeps the raw GUID text, while external_data above keeps the parsed form.
        If p("GUID") IsNot DBNull.Value Then userData.guid = p("GUID").ToString

        'handle images, don't get them if we don't want them. Added for CCUC-497
        If m_bNoImages = False Then
            Try
                Dim portrait As Object
                ' Portraits are fetched only when the row carries non-empty PrimaryPortrait data.
                ' That data also serves as the fallback picture.
                If p("PrimaryPortrait") IsNot Nothing AndAlso p("PrimaryPortrait") IsNot DBNull.Value AndAlso p("PrimaryPortrait").Length > 0 Then

                    pic = New PictureData
                    ' The lookup returns either a collection of images or a ServerResult
                    ' describing a failure.
                    portrait = ClientServerConnection.Instance.FindCollection(GetType(SoftwareHouse.NextGen.Common.SecurityObjects.Images), "ImageType=1 AND ParentID=" & p("ObjectID").ToString)
                    ' If no collection came back, the row's PrimaryPortrait is used instead. The
                    ' warning includes the fault message or the exception message when the
                    ' ServerResult has one.
                    If portrait Is Nothing OrElse TypeOf portrait Is ServerResult Then
                        Dim sr As ServerResult = portrait

                        pic.external_id = GetExternalIDPrefix() & NullToString(p("ObjectID"), "")
                        ' In this fallback path external_data is LastModifiedTime, whereas the
                        ' collection path below stores the prefixed ParentID there.
                        pic.external_data = NullToString(p("LastModifiedTime"), "")
                        pic.picture = p("PrimaryPortrait")

                        If sr IsNot Nothing AndAlso sr.Exception Is Nothing AndAlso sr.Fault IsNot Nothing Then
                            RaiseLoggedEvent(sender, "Invalid Picture Result. Using Thumbnail for user id:" & pic.external_id & vbNewLine & sr.Fault.Message, LOG_TYPE.WRN)
                        ElseIf sr IsNot Nothing AndAlso sr.Exception IsNot Nothing Then
                            RaiseLoggedEvent(sender, "Invalid Picture Result. Using Thumbnail for user id:" & pic.external_id & vbNewLine & sr.Exception.Message, LOG_TYPE.WRN)
                        Else
                            RaiseLoggedEvent(sender, "Invalid Picture Result. Using Thumbnail for user id:" & pic.external_id, LOG_TYPE.WRN)
                        End If
                    ElseIf TypeOf portrait Is IDataServiceCollection Then
                        Dim cs As IDataServiceCollection = portrait
                        ' The first image flagged Primary wins. If none is primary, pic stays a
                        ' new PictureData with nothing filled in.
                        For Each portraitImage As Images In cs
                            If portraitImage.Primary Then
                                pic.external_id = GetExternalIDPrefix() & CStr(portraitImage.ParentID)
                                pic.external_data = GetExternalIDPrefix() & CStr(portraitImage.ParentID)
                                pic.picture = portraitImage.Image
                                Exit For
                            End If
                        Next
                    End If
                End If
            Catch ex As OperationCanceledException
                Throw ex

            Catch ex As Exception

                ' Picture errors are only logged, so the user is still returned and pic may be
                ' partly filled.
                RaiseLoggedEvent(sender, "Error Mapping User Data: " & GetExceptionText(ex, 25), LOG_TYPE.ERR)
            End Try
        End If
        Return userData
    End Function


    ''' <summary>
    ''' Maps a door journal event to a UserLastZoneData object
    ''' </summary>
    ''' <param name="sender">the sender of the log event</param>
    ''' <param name="mpeArgs">MessageProxyEventArgs containing the object to be mapped</param>
    ''' <returns>the mapped UserLastZoneData object</returns>
    ''' <remarks>
    ''' UserLastZoneData mapped properties
    ''' </remarks>
    Private Function MapUserLastZoneFromJournalEvent(ByVal sender As Object,
                                                     ByVal mpeArgs As MessageProxyEventArgs,
                                                     ByVal ccureUserObject As CoreDSO,
                           Optional ByVal conn As DbConnection = Nothing,
                            Optional ByVal trans As DbTransaction = Nothing) As UserLastZoneData

        ' Returns Nothing, after a warning, whenever the user, door or zone cannot be resolved.
        ' The door is read from the event's SecondaryObject by its "GUID" column.
        Dim user_last_zone As New UserLastZoneData
        Dim door As Object = mpeArgs.SecondaryObject
        Try
            Dim journalTimestamp As DateTime = mpeArgs.MessageTime
            ' If the user object or its GUID item is missing, the ToString call throws and the
            ' catch below turns the result into Nothing.
            Dim userGUID As String = ccureUserObject.Item("GUID").ToString
            Dim doorGUID As String = door("GUID").ToString
            Dim zoneId As Integer = -1

            If String.IsNullOrEmpty(userGUID) Then
                RaiseLoggedEvent(sender, "No person found for journal entry at timestamp: " & journalTimestamp.ToString(), LOG_TYPE.WRN)
                Return Nothing
            End If
            If String.IsNullOrEmpty(doorGUID) Then
                RaiseLoggedEvent(sender, "No door found for journal entry at timestamp: " & journalTimestamp.ToString(), LOG_TYPE.WRN)
                Return Nothing
            End If

            Dim dberror = ""
            Dim rows As DataRowCollection

            'get the doorID and the zone1_id and zone2_id fro the gotten door
            rows = g_dbConn.GetDataRowsBySQL("SELECT id, zone_1_id, zone_2_id FROM doors WHERE external_data = '" & (GetExternalIDPrefix() & doorGUID).Replace("'", "''") & "'", conn, trans, dberror)

            ' Nothing means the query itself failed, and dberror then holds the message.
            If rows Is Nothing Then
                RaiseLoggedEvent(sender, "Unable to query XPE db: " & dberror, LOG_TYPE.WRN)
                Return Nothing
            End If
            ' Zero matching doors, or more than one, means no usable door, so nothing is mapped.
            If rows.Count <> 1 Then
                RaiseLoggedEvent(sender, "Invalid door count for door GUID (" & doorGUID & ")", LOG_TYPE.WRN)
                Return Nothing
            End If
            Dim doorId = NullToInt(rows(0).Item("id"), -1)
            Dim zone1Id = NullToInt(rows(0).Item("zone_1_id"), -1)
            Dim zone2Id = NullToInt(rows(0).Item("zone_2_id"), -1)
            ' A door with no zones is skipped without a log entry.
            If (zone1Id = -1) And (zone2Id = -1) Then
                Return Nothing
            End If

            ' Determine the zone based on direction
            If mpeArgs.messages.Contains("InDirection") Or mpeArgs.messages.Contains("OutDirection") Then
                If mpeArgs.messages.Contains("OutDirection") Then
                    zoneId = zone1Id
                Else
                    zoneId = zone2Id
                End If
            Else
                RaiseLoggedEvent(sender, "No direction associated with journal entry, so cannot properly map zone.", LOG_TYPE.WRN)
            End If

            ' zoneId is still -1 here when the event had no direction or when the chosen zone
            ' column was null.
            If zoneId = -1 Then
                RaiseLoggedEvent(sender, "No zone found for journal entry with door ID: " & doorId & " at timestamp: " & journalTimestamp.ToString(), LOG_TYPE.WRN)
                Return Nothing
            End If

            ' The user is found by the bare GUID in users.external_data, not by the prefixed form.
            user_last_zone.external_id = g_dbConn.GetFieldFromField(userGUID, "users", "external_id", "", conn, trans, "external_data", "")
            user_last_zone.current_zone_id = zoneId
            user_last_zone.current_zone_timestamp = journalTimestamp
            ' SpecifyKind keeps the clock value but drops the DateTime kind before it is stored.
            ' last_seen_timestamp gets the same value.
            user_last_zone.current_zone_timestamp = DateTime.SpecifyKind(user_last_zone.current_zone_timestamp.Value, DateTimeKind.Unspecified)
            user_last_zone.last_seen_timestamp = user_last_zone.current_zone_timestamp

        Catch ex As OperationCanceledException
            Throw ex
        Catch ex As Exception
            user_last_zone = Nothing
            RaiseLoggedEvent(sender, "Error in mapping user last zone from journal event: " & GetExceptionText(ex, 25), LOG_TYPE.ERR)
        End Try

        Return user_last_zone
    End Function


    ''' <summary>
    ''' Maps a journal event into an act object
    ''' </summary>
    ''' <param name="sender">the sender of the log event</param>
    ''' <param name="mpeArgs">MessageProxyEventArgs containing the object to be mapped</param>
    ''' <returns>the mapped ActivityData object or Nothing if there is a validation failure</returns>
    ''' <remarks>
    ''' ActivityData mapped properties
    ''' </remarks>
    Private Function MapActivityFromJournalEvent(ByVal sender As Object,
                                                     ByVal mpeArgs As MessageProxyEventArgs,
                                                     ByVal ccureUserObject As CoreDSO,
                           Optional ByVal conn As DbConnection = Nothing,
                            Optional ByVal trans As DbTransaction = Nothing) As ActivityData

        ' Returns a BadgeActivityData, or Nothing when the event is a duplicate or the door has no
        ' zones. If the door row is not found, the activity is still returned, just without door
        ' or zone ids.
        Dim badge_activity As New BadgeActivityData
        Dim direction As String = ""


        Dim door As Object = mpeArgs.SecondaryObject

        Try
            ' An event without OutDirection is treated as InDirection, so direction is always set
            ' here.
            direction = IIf(mpeArgs.messages.Contains("OutDirection"), "OutDirection", "InDirection")

            badge_activity.timestamp = mpeArgs.MessageTime
            badge_activity.external_id = badge_activity.timestamp
            badge_activity.timestamp = DateTime.SpecifyKind(badge_activity.timestamp, DateTimeKind.Unspecified)
            ' Only the "CardAdmitted" message type counts as granted, and the message type itself
            ' is also kept as the notes.
            badge_activity.entry_granted = IIf(mpeArgs.MessageType = "CardAdmitted", True, False)
            badge_activity.notes = NullToString(mpeArgs.MessageType, "")
            badge_activity.user_name = NullToString(ccureUserObject.Item("Name"), "")
            ' Users keep the bare GUID in external_data. user_id is -1 when no user has it. The
            ' duplicate check below is then skipped.
            badge_activity.user_id = g_dbConn.GetIDFromField(ccureUserObject.Item("GUID").ToString, "users", "external_data", -1, True, conn, trans, False)
            badge_activity.external_data = GetExternalIDPrefix() & ccureUserObject.Item("GUID").ToString

            ' Each message adds its text followed by " - ". A message that is a list adds each of
            ' its items first, then its own text. Messages "CardAdmitted" and "InDirection" end up
            ' as "CardAdmitted - InDirection -" once trailing spaces are trimmed.
            For Each msg In mpeArgs.messages
                If TypeOf (msg) Is IList Then
                    For Each val As Object In DirectCast(msg, IList)
                        badge_activity.full_text &= val.ToString & " - "
                    Next
                End If
                badge_activity.full_text &= msg.ToString & " - "
            Next
            badge_activity.full_text = badge_activity.full_text.TrimEnd(" "c)
            If badge_activity.user_id <> -1 Then
                ' An event counts as a duplicate when an activity already exists for the same user
                ' at the same timestamp. The timestamp is written with invariant culture and with
                ' trailing zero fractions dropped, so 10:15:30.1200000 compares as "10:15:30.12".
                If g_dbConn.ExecuteScalarQuery("select id from badge_activities where user_id=" & badge_activity.user_id & " AND timestamp='" & badge_activity.timestamp.ToString("yyyy-MM-dd HH:mm:ss.FFFFFFF", CultureInfo.InvariantCulture) & "'", "", conn, trans, "") > 0 Then Return Nothing
            End If
            Dim rows As DataRowCollection

            'set door_ids
            rows = g_dbConn.GetDataRowsBySQL("SELECT id, zone_1_id, zone_2_id FROM doors WHERE external_data = '" & (GetExternalIDPrefix() & door("GUID").ToString).Replace("'", "''") & "'", Nothing, Nothing, "")
            If rows IsNot Nothing AndAlso rows.Count = 1 Then
                Dim row As DataRow = rows(0)

                badge_activity.door_id = NullToInt(row("id"), -1)
                Dim zone1Id = NullToInt(row("zone_1_id"), -1)
                Dim zone2Id = NullToInt(row("zone_2_id"), -1)
                ' A door with no zones drops the whole activity, not just its zone fields.
                If (zone1Id = -1) And (zone2Id = -1) Then
                    Return Nothing
                End If
                'set zone_start_id & zone_end_id
                If badge_activity.door_id > 0 Then
                    If String.IsNullOrEmpty(direction) Then
                        RaiseLoggedEvent(sender, "No direction associated with journal entry, so cannot properly map zone.", LOG_TYPE.WRN)
                    ElseIf direction = "OutDirection" Then
                        badge_activity.zone_end_id = zone1Id
                        badge_activity.zone_start_id = zone2Id
                    Else
                        badge_activity.zone_start_id = zone1Id
                        badge_activity.zone_end_id = zone2Id
                    End If
                End If
            End If

        Catch ex As OperationCanceledException
            Throw ex
        Catch ex As Exception
            ' Any other error is logged and the activity is discarded.
            badge_activity = Nothing
            RaiseLoggedEvent(sender, "Error in mapping activity from journal event: " & GetExceptionText(ex, 25), LOG_TYPE.ERR)
        End Try

        Return badge_activity
    End Function

End Class
