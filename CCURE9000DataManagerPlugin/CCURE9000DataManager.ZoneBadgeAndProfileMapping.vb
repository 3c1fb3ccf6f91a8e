' Converts records from the access-control server and its journal into the sync client's models
' (user last zone, badge, company, group), and keeps users' profile assignment in the local
' database in step with a clearance group. Source ObjectIDs get GetExternalIDPrefix() prepended,
' and that prefixed value is the key these mappings use to find doors, zones and users through
' g_dbConn. MapBadgeData may call LoadCHUIDs, which fills the shared m_htCHUIDs table of CHUID
' lengths once and reuses it on later calls. UpdateClearanceUserProfiles runs apart from the
' mappers and issues bulk UPDATEs on the users table.
Imports Ralvaria
Imports Ralvaria.Models
Imports Ralvaria.Utilities
Imports Ralvaria.Utilities.Logging
Imports SoftwareHouse.CrossFire.Common.ClientInterfaceLayer
Imports SoftwareHouse.CrossFire.Common.ClientInterfaceLayer.ServerCommands
Imports SoftwareHouse.CrossFire.Common.Objects
Imports SoftwareHouse.CrossFire.Common.Core
Imports SoftwareHouse.NextGen.Common.SecurityObjects

Partial Public Class CCURE9000DataManager : Inherits SQLImportDataManagerPlugin.SQLImportDataManager
#Region "Member Variables"

#End Region

#Region "Mapping Functions"

    ''' <summary>
    ''' Turns one journal entry into a last-zone record by finding the door by its prefixed
    ''' external_data and picking one of its two zones from the entry's direction. It returns
    ''' Nothing if the person or door GUID is empty, the query fails, the door does not match
    ''' exactly one row, both zones are missing, or the chosen zone is missing while the door has an
    ''' id.
    ''' </summary>
    Private Function MapUserLastZoneFromJournal(ByVal sender As Object, ByVal journalObj As Object, ByRef dtTimestamp As Date, Optional ByVal conn As System.Data.Common.DbConnection = Nothing, Optional ByVal trans As System.Data.Common.DbTransaction = Nothing) As Ralvaria.Models.UserLastZoneData
        Dim objUserLastZone As New Ralvaria.Models.UserLastZoneData()
        Dim sDirection As String = ""
        Dim dtTS As DateTime = CType(journalObj("MessageUTC"), DateTime)
        Dim sPersonGUID As String = journalObj("PrimaryObjectIdentity").ToString()
        Dim sDoorGUID As String = journalObj("SecondaryObjectIdentity").ToString()
        Dim iZoneID As Integer = -1

        'Get Direction from journal
        GetJournalDirection(journalObj, sDirection)

        If String.IsNullOrEmpty(sPersonGUID) Then
            RaiseLoggedEvent(sender, "No person found for journal entry at timestamp: " & dtTS.ToString(), LOG_TYPE.MESSAGE)
            Return Nothing
        End If
        If String.IsNullOrEmpty(sDoorGUID) Then
            RaiseLoggedEvent(sender, "No door found for journal entry at timestamp: " & dtTS.ToString(), LOG_TYPE.MESSAGE)
            Return Nothing
        End If

        Dim sErrMsg As String = ""
        ' The door is matched on its prefixed external_data. Single quotes are doubled so the
        ' identity fits inside the string literal.
        Dim sSql As String = "SELECT id, zone_1_id, zone_2_id FROM doors WHERE external_data = '" & (GetExternalIDPrefix() & sDoorGUID).Replace("'", "''") & "'"
        ' A Nothing result counts as a query failure, and the text placed in sErrMsg is logged.
        Dim dataDoor As System.Data.DataRowCollection = Me.g_dbConn.GetDataRowsBySQL(sSql, conn, trans, sErrMsg)

        If dataDoor Is Nothing Then
            RaiseLoggedEvent(sender, "Unable to query XPE db: " & sErrMsg, LOG_TYPE.MESSAGE)
            Return Nothing
        End If

        ' Zero matches and duplicate matches are both rejected, so two doors sharing one
        ' external_data make every journal entry for that door unmappable.
        If dataDoor.Count <> 1 Then
            RaiseLoggedEvent(sender, "Invalid door count for door GUID (" & sDoorGUID & ")", LOG_TYPE.MESSAGE)
            Return Nothing
        End If

        ' Got a valid door, so extract the door ID and the cooresponding zones
        Dim iDoorID As Integer = NullToInt(dataDoor.Item(0)("id"), -1)
        ' NullToInt maps a NULL zone column to -1, so a NULL zone and an absent zone are handled
        ' the same way.
        Dim iDoorZone1ID As Integer = NullToInt(dataDoor.Item(0)("zone_1_id"), -1)
        Dim iDoorZone2ID As Integer = NullToInt(dataDoor.Item(0)("zone_2_id"), -1)

        ' Look at the 2 zone IDs associated with this door
        If iDoorZone1ID = -1 And iDoorZone2ID = -1 Then
            Return Nothing
        End If

        ' At this point, we know at least one of the door zones is valid.... now try to
        ' figure out which one.....        
        If String.IsNullOrEmpty(sDirection) Then
            RaiseLoggedEvent(sender, "No direction associated with journal entry, so cannot properly map zone.", LOG_TYPE.MESSAGE)
        Else
            ' Example: for a door with zone_1_id 5 and zone_2_id 8, "OutDirection" gives 5 and any
            ' other non-empty direction gives 8; if the chosen side is -1 the entry is dropped at
            ' the next check.
            If sDirection = "OutDirection" Then
                iZoneID = iDoorZone1ID
            Else
                iZoneID = iDoorZone2ID
            End If
        End If

        ' set zone for use
        objUserLastZone.current_zone_id = iZoneID

        ' A missing zone drops the entry only when the door row has an id; with a NULL door id the
        ' record is returned with current_zone_id -1.
        If iDoorID <> -1 And iZoneID = -1 Then
            RaiseLoggedEvent(sender, "No zone found for journal entry with door ID: " & iDoorID & " at timestamp: " & dtTS.ToString(), LOG_TYPE.MESSAGE)
            Return Nothing
        Else
            ' The person GUID is passed here without the prefix, whereas the door lookup above
            ' prefixes its GUID.
            objUserLastZone.external_id = Me.g_dbConn.GetFieldFromField(sPersonGUID, "users", "external_id", "", conn, trans, "external_data", "")
            objUserLastZone.current_zone_timestamp = dtTS
            ' SpecifyKind keeps the clock value and only clears the UTC marker, so 14:00 UTC is
            ' stored as 14:00 with no conversion; last_seen then copies that same value.
            objUserLastZone.current_zone_timestamp = DateTime.SpecifyKind(objUserLastZone.current_zone_timestamp.Value, DateTimeKind.Unspecified)
            objUserLastZone.last_seen_timestamp = objUserLastZone.current_zone_timestamp
            Return objUserLastZone
        End If

    End Function

    ''' <summary>
    ''' Has three outcomes: with AreaID, AreaAccessTime and ObjectID all present it returns a full
    ''' record; with AreaID missing but the other two present it returns a record with zone -1;
    ''' otherwise it returns Nothing.
    ''' </summary>
    Private Function MapUserLastZoneData(sender As Object, p As Object, Optional conn As System.Data.Common.DbConnection = Nothing, Optional trans As System.Data.Common.DbTransaction = Nothing) As Ralvaria.Models.UserLastZoneData

        If (p("AreaID") IsNot DBNull.Value) AndAlso p("AreaID") IsNot Nothing AndAlso
                    (p("AreaAccessTime") IsNot DBNull.Value) AndAlso p("AreaAccessTime") IsNot Nothing AndAlso
                    (p("ObjectID") IsNot DBNull.Value) AndAlso p("ObjectID") IsNot Nothing Then

            Dim sAreaID As String = ""
            Dim dtAccessTime As DateTime = Now
            Dim rval As New Ralvaria.Models.UserLastZoneData()

            sAreaID = GetExternalIDPrefix() & NullToString(p("AreaID"), "")
            dtAccessTime = CDate(p("AreaAccessTime"))

            rval.current_zone_timestamp = dtAccessTime
            rval.external_id = GetExternalIDPrefix() & p("ObjectID")

            ' A blank AreaID leaves sAreaID equal to the prefix alone, so this test catches it and
            ' gives zone -1 without a lookup.
            If sAreaID = "" Or sAreaID = GetExternalIDPrefix() Then
                rval.current_zone_id = -1
                RaiseLoggedEvent(sender, "MapUserLastZoneData ObjectID = " & NullToString(p("ObjectID"), "") & " AreaID = " & NullToString(p("AreaID"), ""), LOG_TYPE.MESSAGE_DEBUG)
            Else
                ' The zone id is resolved from zones.external_id by the prefixed area id, with -1
                ' passed as the fallback.
                rval.current_zone_id = g_dbConn.GetIDFromField(sAreaID, "zones", "external_id", -1, False, conn, trans, False)

                RaiseLoggedEvent(sender, "MapUserLastZoneData, Area not nothing: ObjectID = " & NullToString(p("ObjectID"), "") & " AreaID = " & NullToString(p("AreaID"), ""), LOG_TYPE.MESSAGE_DEBUG)

            End If

            rval.current_zone_timestamp = DateTime.SpecifyKind(rval.current_zone_timestamp.Value, DateTimeKind.Unspecified)
            rval.last_seen_timestamp = rval.current_zone_timestamp

            Return rval
        ElseIf (p("ObjectID") IsNot DBNull.Value) AndAlso p("ObjectID") IsNot Nothing AndAlso
                    (p("AreaAccessTime") IsNot DBNull.Value) AndAlso p("AreaAccessTime") IsNot Nothing Then
            RaiseLoggedEvent(sender, "MapUserLastZoneData, Object contains Empty Area or AreaTime - ObjectID=" & NullToString(p("ObjectID"), ""), LOG_TYPE.MESSAGE_DEBUG)
            Dim rval As New Ralvaria.Models.UserLastZoneData()
            rval.external_id = GetExternalIDPrefix() & p("ObjectID")
            rval.current_zone_id = -1
            ' Unlike the first branch, the raw access time is stored without SpecifyKind, and
            ' last_seen_timestamp is left Nothing.
            rval.current_zone_timestamp = p("AreaAccessTime")
            rval.last_seen_timestamp = Nothing
            Return rval

        Else
            Return Nothing
        End If

    End Function

#End Region

#Region "Clearance User Profiles Sync Helper Functions"

    ''' <summary>
    ''' Acts only when a clearance group name is set and the clearance profile id is not -1, and
    ''' returns True when it skips. It selects the live members of that group, moves them onto the
    ''' clearance profile, then moves every other user on that profile back to the default user
    ''' profile. Any error except cancellation is logged and gives False.
    ''' </summary>
    Private Function UpdateClearanceUserProfiles(sender As Object) As Boolean
        Try
            'first remove the right profile IDs.
            If Not String.IsNullOrEmpty(m_sClearanceGroup) And m_iDefaultClearanceProfileID <> -1 Then
                Dim sExtIDCriteria As String = ""
                If GetExternalIDPrefix() <> "" Then
                    ' When a prefix exists, the LIKE filter limits both the member selection and
                    ' the reset to users whose external_id starts with the prefix.
                    sExtIDCriteria = " AND users.external_id LIKE '" & GetExternalIDPrefix().Replace("'", "''") & "%'"
                End If

                RaiseLoggedEvent(sender, "Updating Default Clearances User Profiles", LOG_TYPE.MESSAGE_DEBUG)

                'select a distinct list of people to be cleared.
                Dim sSQL As String = "
          select distinct user_id as id from groups_users inner join groups on groups.id = groups_users.group_id
          inner join users on users.id = groups_users.user_id
          where groups.name = '" & m_sClearanceGroup.Replace("'", "''") & "' and
          groups_users.deleted_at IS NULL 
          and groups.deleted_at IS NULL 
          AND groups_users.external_id IS NOT NULL 
          AND groups.external_id IS NOT NULL
          AND users.external_id IS NOT NULL 
          AND users.deleted_at IS NULL" & sExtIDCriteria

                ' Deleted links, groups and users, and rows without external ids, are excluded, so
                ' only live rows from the external source decide who is cleared.
                Dim dtUsers As DataTable = g_dbConn.GetDataTableBySQL(sSQL)
                Dim sql As String
                Dim sqlNotCleared As String

                sql = " WHERE ID IN ("
                Dim ids As String = ""
                Dim s As String

                ' Example: ids 4, 9 and 12 give "UPDATE users set user_profile_id=P WHERE ID IN
                ' (4,9,12) AND (user_profile_id is null or user_profile_id <> P);". Users already
                ' on P are skipped, so the logged count covers only real changes.
                If dtUsers.Rows.Count > 0 Then
                    'put together the string of ids.
                    Dim iTemp As Integer = 0
                    For Each r As DataRow In dtUsers.Rows
                        iTemp = iTemp + 1
                        ids = ids & NullToString(r("id"), "")
                        If iTemp < dtUsers.Rows.Count Then
                            ids = ids & ","
                        End If
                    Next

                    'update the correct profiles.
                    sql = sql & ids & ") AND (user_profile_id is null or user_profile_id <> " & m_iDefaultClearanceProfileID & ");"

                    s = "UPDATE users set user_profile_id=" & m_iDefaultClearanceProfileID & sql
                    Dim iUsersChanged As Integer = g_dbConn.ExecuteNonQuery(s)
                    RaiseLoggedEvent(sender, "Updated " & CStr(iUsersChanged) & " Clearances User Profiles", LOG_TYPE.MESSAGE_DEBUG)
                End If

                'update everyone's whose profiles need to be updated.
                sqlNotCleared = ""
                ' An empty id list would produce "NOT IN()", so the empty case uses a statement
                ' without that clause and resets every prefixed user on the clearance profile.
                If dtUsers.Rows.Count > 0 Then
                    ' Only users currently on the clearance profile are reset, so users on any
                    ' other profile are left alone.
                    sqlNotCleared = "UPDATE users set user_profile_id=" & m_iDefaultUserProfileID & " WHERE ID NOT IN(" & ids & ") AND user_profile_id = " & m_iDefaultClearanceProfileID & sExtIDCriteria
                Else
                    'if there were no rows, then everyone needs their clearance profile ID set back to normal user ID.
                    sqlNotCleared = "UPDATE users set user_profile_id=" & m_iDefaultUserProfileID & " WHERE user_profile_id = " & m_iDefaultClearanceProfileID & sExtIDCriteria
                End If

                Dim iUsersChanged2 As Integer = g_dbConn.ExecuteNonQuery(sqlNotCleared)
                RaiseLoggedEvent(sender, "Removed " & CStr(iUsersChanged2) & " Clearances User Profiles", LOG_TYPE.MESSAGE_DEBUG)
            End If

        Catch ex As OperationCanceledException
            ' Cancellation is passed up rather than logged, so a cancelled sync stops instead of
            ' returning False.
            Throw ex
        Catch ex As Exception
            RaiseLoggedEvent(sender, "Error during Update Clearance User Profiles: " & GetExceptionText(ex, 25), LOG_TYPE.MESSAGE_ERROR)
            Return False
        End Try

        Return True
    End Function

#End Region

#Region "Train System Section"
#Region "PACS Server Unit Helper Functions"
    ''' <summary>
    ''' Caches CHUID format ObjectID to CHUIDLength from the server. It returns at once if the cache
    ''' already has entries. On a Nothing or ServerResult reply it logs the fault and leaves the
    ''' cache unfilled, so the next call tries again.
    ''' </summary>
    Private Sub LoadCHUIDs(ByVal sender As Object)
        Dim objResult As Object
        Try
            If (m_htCHUIDs IsNot Nothing AndAlso m_htCHUIDs.Count > 0) Then
                Return
            End If

            objResult = ClientServerConnection.Instance.FindCollection(GetType(CHUIDFormat), "")
            If objResult Is Nothing OrElse TypeOf objResult Is ServerResult Then
                Dim objFaultResult As ServerResult = CType(objResult, ServerResult)
                If (objFaultResult IsNot Nothing AndAlso objFaultResult.Exception Is Nothing) AndAlso Not objFaultResult.Fault Is Nothing Then
                    RaiseLoggedEvent(sender, "Invalid CHUID Result. Using Thumbnail for user id:" & ControlChars.NewLine & objFaultResult.Fault.Message, LOG_TYPE.MESSAGE)
                ElseIf objFaultResult IsNot Nothing AndAlso objFaultResult.Exception IsNot Nothing Then
                    RaiseLoggedEvent(sender, "Invalid CHUID Result. Using Thumbnail for user id:" & ControlChars.NewLine & objFaultResult.Exception.Message, LOG_TYPE.MESSAGE)
                Else
                    RaiseLoggedEvent(sender, "Invalid CHUID Result. Using Thumbnail for user id:", LOG_TYPE.MESSAGE)
                End If
                Return
            End If

            ' If an Add throws partway through, for example on a repeated ObjectID, the entries
            ' added so far stay in the table, and because it is then non-empty it is not reloaded.
            m_htCHUIDs = New Hashtable
            For Each item As CHUIDFormat In CType(objResult, System.Collections.IEnumerable)
                If Not item Is Nothing Then
                    m_htCHUIDs.Add(item.ObjectID, item.CHUIDLength)
                End If
            Next

        Catch ex As OperationCanceledException
            Throw ex
        Catch ex As Exception
            RaiseLoggedEvent(sender, "Failed to load CHUIDs: " & GetExceptionText(ex, 25), LOG_TYPE.MESSAGE_ERROR)
        End Try
    End Sub

#End Region

#End Region

#Region "Mapping Data Functions"
    ''' <summary>
    ''' Map the Badge Data CCURE format into the generic format for the sync client to interpret
    ''' </summary>
    ''' <param name="sender">The object sending this to map (typically <see cref="CCURE9000DataManager"/>)</param>
    ''' <param name="b">The CCURE object to be mapped.</param>
    ''' <returns>A badge product.</returns>
    Private Function MapBadgeData(ByVal sender As Object, ByVal b As Object, ByVal conn As System.Data.Common.DbConnection, ByVal trans As System.Data.Common.DbTransaction) As Ralvaria.Models.BadgeData
        ' The 1970 defaults are only placeholders; they are compared with Now only when the
        ' matching date flag is set.
        Dim badge As New Ralvaria.Models.BadgeData()
        Dim dtValidStart As New Date(1970, 1, 1)
        Dim dtValidEnd As New Date(1970, 1, 1)

        Try

            badge.external_id = GetExternalIDPrefix() & b("ObjectID")
            Dim sCHUID As String = b("CHUID").ToString()
            Dim iFormatID As Integer = NullToInt(b("CHUIDFormatID"), -1)

            'Check Types of Badges, and correct badge no.
            If iFormatID <> 1 AndAlso m_bUseCHUIDBadge Then 'Check if CHUID 
                If m_bTrimCHUID Then 'Test with no badge_no offset
                    ' Example: "000123456" becomes "123456"; an all-zero CHUID becomes empty and
                    ' is rejected below.
                    badge.badge_no = sCHUID.TrimStart("0"c)
                Else
                    Try
                        LoadCHUIDs(sender)
                        If (m_htCHUIDs IsNot Nothing AndAlso m_htCHUIDs.ContainsKey(iFormatID)) Then
                            Dim iFormatLength As Object = m_htCHUIDs(iFormatID)
                            ' Example: a 13-character CHUID "0000123456789" with format length 9
                            ' takes Substring(4, 9), giving "123456789". A length longer than the
                            ' CHUID throws, which is logged, and the badge is dropped.
                            badge.badge_no = sCHUID.Substring(sCHUID.Length - iFormatLength, iFormatLength)
                        Else
                            badge.badge_no = sCHUID.TrimStart("0"c)
                        End If
                    Catch ex As OperationCanceledException
                        Throw ex
                    Catch ex As Exception
                        RaiseLoggedEvent(sender, "Exception in parsing CHUID: " & GetExceptionText(ex, 25), LOG_TYPE.MESSAGE_ERROR)
                        Return Nothing
                    End Try
                End If
            Else
                badge.badge_no = NullToString(b("CardNumber"), "")
            End If

            ' If we try to save a record with an empty or zero string as a
            ' badge_no then bail out and return nothing here...
            If String.IsNullOrEmpty(badge.badge_no) Then
                Return Nothing
            End If

            ' Only the exact string "0" is rejected; CardNumber values are not trimmed first, so
            ' "00" passes.
            If badge.badge_no = "0" Then
                Return Nothing
            End If

            badge.facility_code = NullToString(b("FacilityCode"), "")

            ' Check the activation and expiration dates
            Dim bHasStartDate As Boolean = False
            Dim bHasEndDate As Boolean = False

            ' Date.Parse follows the current culture, and a value it cannot parse leaves the flag
            ' False, so that bound is ignored for validity.
            If (b("ActivationDateTime") IsNot DBNull.Value AndAlso Not String.IsNullOrEmpty(b("ActivationDateTime"))) Then
                Try
                    badge.activation_date = Date.Parse(b("ActivationDateTime"))
                    dtValidStart = CDate(badge.activation_date)
                    bHasStartDate = True
                Catch ex As OperationCanceledException
                    Throw ex
                Catch ex As Exception
                    bHasStartDate = False
                End Try
            End If
            If (b("ExpirationDateTime") IsNot DBNull.Value AndAlso Not String.IsNullOrEmpty(b("ExpirationDateTime"))) Then
                Try
                    badge.expiration_date = Date.Parse(b("ExpirationDateTime"))
                    dtValidEnd = CDate(badge.expiration_date)
                    bHasEndDate = True
                Catch ex As OperationCanceledException
                    Throw ex
                Catch ex As Exception
                    bHasEndDate = False
                End Try
            End If

            ' Mark invalid if disabled, lost, or stolen
            If b("Disabled") Then
                badge.invalid = "Disabled"
            ElseIf b("Lost") Then
                badge.invalid = "Lost"
            ElseIf b("Stolen") Then
                badge.invalid = "Stolen"
            End If

            ' Check the start end end times against the current date/time. Mark invalid
            ' if the start date/time is in the future or if the end date/time is in
            ' the past (subtractive logic there instead of all of the logic one would
            ' expect since we're using the "invalid" field to implement all this 
            ' functionality....
            If badge.invalid <> "" Then
                badge.invalid = badge.invalid
            ElseIf bHasStartDate And dtValidStart > Now Then
                badge.invalid = "Not Active Yet"
            ElseIf bHasEndDate And dtValidEnd <= Now Then
                badge.invalid = "Expired"
            Else
                badge.invalid = ""
            End If

            badge.external_data = GetExternalIDPrefix() & b("PersonnelID")
            ' The owner is resolved from users.external_id by the prefixed PersonnelID, with -1
            ' passed as the fallback.
            badge.user_id = Me.g_dbConn.GetIDFromField(GetExternalIDPrefix() & NullToString(b("PersonnelID"), ""), "users", "external_id", -1, False, conn, trans, False)
        Catch ex As OperationCanceledException
            Throw ex
        Catch exc As Exception
            ' A failure here is logged as an error and drops the badge, as a CHUID failure does.
            RaiseLoggedEvent(sender, "Error in MapBadgeData: " & exc.ToString(), LOG_TYPE.MESSAGE_ERROR)
            Return Nothing
        End Try

        Return badge
    End Function

    Private Function MapCompanyData(sender As Object, dr As Object) As Ralvaria.Models.CompanyData
        Dim rval As Ralvaria.Models.CompanyData = New Ralvaria.Models.CompanyData()

        ' Name is assigned directly without NullToString, unlike MapGroupData.
        rval.name = dr("Name")
        rval.external_id = GetExternalIDPrefix() & dr("ObjectID")

        Return rval
    End Function

    Private Function MapGroupData(sender As Object, ByVal c As Object) As Ralvaria.Models.GroupData
        Dim rval As Ralvaria.Models.GroupData = New Ralvaria.Models.GroupData

        ' The prefixed ObjectID becomes the group's external_id, and a NULL Name becomes an empty
        ' string.
        rval.external_id = GetExternalIDPrefix() & c("ObjectID")
        rval.name = NullToString(c("Name"), "")

        Return rval
    End Function

#End Region


End Class
