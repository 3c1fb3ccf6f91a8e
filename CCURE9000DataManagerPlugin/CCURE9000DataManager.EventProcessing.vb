' Turns CCURE software objects and journal rows into BaseData records for the sync, post-processes
' each queued batch, and builds diagnostic text. ProcessCCURESoftwareEvent picks a mapper by the
' object's type-name suffix and appends the results, with their dependencies, to a list the caller
' owns. ProcessJournalEntry maps one journal row to activity or occupancy data and moves a
' caller-held timestamp high-water mark forward. PostProcessMessageQueueEvents then runs over the
' batch: it aligns stored badge validity with users whose active flag changed, and links queued
' badges and group memberships to their queued users. GetMessageEventArgs and GetObjectAttributes
' call each other to format objects for trace logs.
Imports SoftwareHouse.CrossFire.Common.DataServiceLayer
Imports Ralvaria.Models
Imports Ralvaria.Utilities
Imports Ralvaria.Utilities.Logging
Imports SoftwareHouse.NextGen.Common.SecurityObjects
Imports SoftwareHouse.CrossFire.Common.Objects
Imports SoftwareHouse.CrossFire.Common.EventServer
Imports SoftwareHouse.CrossFire.Common.ClientInterfaceLayer
Imports System.Reflection
Imports System.Data.Common
Imports SoftwareHouse.NextGen.Common.SecurityObjectDefinitions
Imports SoftwareHouse.CrossFire.Peripheral
Imports SoftwareHouse.CrossFire.Common.ObjectDefinitions
Imports SoftwareHouse.CrossFire.Device
Imports SoftwareHouse.CrossFire.Common.Core
Imports Ralvaria.DatabaseSync

Partial Public Class CCURE9000DataManager
    Inherits SQLImportDataManagerPlugin.SQLImportDataManager

    ''' <summary>
    ''' Works in two passes over lstData. The first pass collects queued users and updates stored
    ''' badges of users whose active flag changed. The second pass edits badges and group links
    ''' inside the list itself. Every path that finishes returns True.
    ''' </summary>
    Protected Overloads Overrides Function PostProcessMessageQueueEvents(ByRef lstData As List(Of BaseData)) As Boolean
        Dim sender As Object = Me
        ' Both tables are keyed by user external_id. If a user appears twice in the batch, the
        ' later entry overwrites the earlier one.
        Dim dicUserActive As New Hashtable()
        Dim dicUsers As New Hashtable()


        Dim sExtIDsOnQueue As String = ""

        For Each obj As BaseData In lstData
            If TypeOf obj Is UserData Then
                dicUserActive(obj.external_id) = CType(obj, UserData).active
                dicUsers(obj.external_id) = obj
                ' Builds a quoted SQL IN list, doubling any single quote. For example, O'Neil
                ' becomes 'O''Neil', and two users give 'A','B',.
                sExtIDsOnQueue &= "'" & If(obj.external_id, "").Replace("'", "''") & "',"
            End If
        Next
        ' Drops the final comma, so 'A','B', becomes 'A','B'. If no user is queued the string
        ' stays empty and the whole badge update is skipped.
        sExtIDsOnQueue = sExtIDsOnQueue.TrimEnd(",")

        'Check if there are any users in the data queue for which the active state changed and update their badges
        If Not String.IsNullOrEmpty(sExtIDsOnQueue) Then
            Dim lstUsersWhichMadeActive As New List(Of String)
            Dim lstUsersWhichMadeDisabled As New List(Of String)

            RaiseLoggedEvent(sender, "Querying for users active state changing", LOG_TYPE.TRACE)
            Dim sErr As String = ""
            ' The inner join returns only users who own at least one badge, one row per badge. A
            ' user with three badges yields three rows, which the Contains checks below reduce to
            ' one entry.
            Dim dr As DataRowCollection = g_dbConn.GetDataRowsBySQL($"SELECT users.external_id as users_external_id, users.active
                                            FROM badges INNER JOIN users on users.id=badges.user_id 
                                            where users.external_id IN ({sExtIDsOnQueue})", Nothing, Nothing, sErr)
            For Each row As DataRow In dr
                Dim sUserExtID As String = NullToString(row("users_external_id"), "")
                If dicUserActive.ContainsKey(sUserExtID) Then
                    ' Acts only on a real change. For example, stored active False with queued
                    ' True puts the user in the made-active list, while equal values are ignored.
                    If NullToBoolean(row("active")) <> dicUserActive(sUserExtID) Then
                        If CBool(dicUserActive(sUserExtID)) = True Then
                            If Not lstUsersWhichMadeActive.Contains(sUserExtID) Then
                                lstUsersWhichMadeActive.Add(sUserExtID)
                            End If
                            ' Removing the user from the opposite list keeps each user in at most
                            ' one of the two lists.
                            If lstUsersWhichMadeDisabled.Contains(sUserExtID) Then
                                lstUsersWhichMadeDisabled.Remove(sUserExtID)
                            End If
                        Else
                            If Not lstUsersWhichMadeDisabled.Contains(sUserExtID) Then
                                lstUsersWhichMadeDisabled.Add(sUserExtID)
                            End If
                            If lstUsersWhichMadeActive.Contains(sUserExtID) Then
                                lstUsersWhichMadeActive.Remove(sUserExtID)
                            End If
                        End If

                    End If
                End If
            Next

            Dim sUIDsWhichMadeDisabled As String = ""
            For Each sUserDisabled As String In lstUsersWhichMadeDisabled
                sUIDsWhichMadeDisabled &= "'" & sUserDisabled.Replace("'", "''") & "',"
            Next
            sUIDsWhichMadeDisabled = sUIDsWhichMadeDisabled.TrimEnd(",")
            Dim sUpdateErr As String = ""
            If Not String.IsNullOrEmpty(sUIDsWhichMadeDisabled) Then
                Dim nCount As Integer
                ' Marks badges whose external_data matches a disabled user. Only badges with no
                ' invalid reason are touched, so a badge already invalid for another reason keeps
                ' that reason.
                nCount = g_dbConn.ExecuteNonQuery($"UPDATE badges set updated_at=NOW(),invalid='User Disabled' WHERE (invalid IS NULL or invalid = '') AND external_data IN ({sUIDsWhichMadeDisabled})",
                                                  sUpdateErr)
                ' A negative count means the statement failed, and sUpdateErr then holds the error text.
                If nCount >= 0 Then
                    RaiseLoggedEvent(sender, $"Users State has Changed to Disabled for following IDs: {sUIDsWhichMadeDisabled} #Changed: {nCount}", LOG_TYPE.TRACE)
                Else
                    RaiseLoggedEvent(sender, $"Error Settings Badges Disabled for following User IDs: {sUIDsWhichMadeDisabled}" & vbCrLf & sUpdateErr, LOG_TYPE.TRACE)
                End If
            End If
            Dim sUIDsWhichMadeActive As String = ""
            For Each sUserActive As String In lstUsersWhichMadeActive
                sUIDsWhichMadeActive &= "'" & sUserActive.Replace("'", "''") & "',"
            Next
            sUIDsWhichMadeActive = sUIDsWhichMadeActive.TrimEnd(",")
            If Not String.IsNullOrEmpty(sUIDsWhichMadeActive) Then
                ' Cleared so that an error text left by the disable update is not reported for the
                ' activate update.
                sUpdateErr = ""
                Dim nCount As Integer
                ' Clears only the 'User Disabled' marker, so other invalid reasons survive
                ' reactivation. This marker must match the text set in the disable update and in
                ' the badge loop below.
                nCount = g_dbConn.ExecuteNonQuery($"UPDATE badges set updated_at=NOW(),invalid='' WHERE invalid = 'User Disabled' AND external_data IN ({sUIDsWhichMadeActive})",
                                                  sUpdateErr)
                If nCount >= 0 Then
                    RaiseLoggedEvent(sender, $"Users State has Changed to Active for following IDs: {sUIDsWhichMadeActive} #Changed: {nCount}", LOG_TYPE.TRACE)
                Else
                    RaiseLoggedEvent(sender, $"Error Settings Badges Active for following User IDs: {sUIDsWhichMadeActive}" & vbCrLf & sUpdateErr, LOG_TYPE.TRACE)
                End If
            End If

        End If

        ' Second pass. Badges and group memberships whose external_data names a queued user are
        ' added to that user's lstDependencies under the field name user_id.
        For Each objBase As BaseData In lstData

            If TypeOf objBase Is BadgeData Then
                Dim sUserExtID As String = CType(objBase, BadgeData).external_data
                If Not String.IsNullOrEmpty(sUserExtID) Then
                    If dicUsers.ContainsKey(sUserExtID) Then
                        CType(dicUsers(sUserExtID), UserData).lstDependencies.Add(New BaseDataDependency("user_id", objBase, ""))
                    End If
                End If
                ' Covers badges that arrive in this batch, which the database update above could
                ' not reach. For example, if user X is queued with active False and a queued badge
                ' with external_data X has an empty invalid, that badge gets 'User Disabled'.
                If Not String.IsNullOrEmpty(objBase.external_data) AndAlso dicUserActive.ContainsKey(objBase.external_data) Then
                    If String.IsNullOrEmpty(CType(objBase, BadgeData).invalid) AndAlso dicUserActive(objBase.external_data) = False Then
                        'A badge of a disabled user was marked as valid, so mark it disabled again
                        CType(objBase, BadgeData).invalid = "User Disabled"
                    End If
                End If
            ElseIf TypeOf objBase Is GroupUserData Then
                Dim sUserExtID As String = CType(objBase, GroupUserData).external_data
                If dicUsers.ContainsKey(sUserExtID) Then
                    CType(dicUsers(sUserExtID), UserData).lstDependencies.Add(New BaseDataDependency("user_id", objBase, ""))
                End If
            End If
        Next
        Return True
    End Function

    ''' <summary>
    ''' Maps one journal row. Activity mapping wins when both flags are set, and if neither flag is
    ''' set the function returns Nothing. dtLastTimestamp only moves forward: with 10:00 stored, a
    ''' row at 10:05 raises it to 10:05, while a row at 09:59 leaves it at 10:00.
    ''' </summary>
    Private Overloads Function ProcessJournalEntry(sender As Object, j As DataRow,
                                                conn As DbConnection, trans As DbTransaction,
                                                ByRef dtLastTimestamp As DateTime) As BaseData

        Dim bdJ As BaseData = Nothing
        If m_bActivitiesFromDM Then
            Dim aj As BadgeActivityData = MapActivityData(sender, j, conn, trans)
            If aj IsNot Nothing AndAlso aj.timestamp > dtLastTimestamp Then
                dtLastTimestamp = aj.timestamp
            End If
            bdJ = aj
        ElseIf m_bPullOccupancy Then
            Dim uljd As UserLastZoneData = MapUserLastZoneFromJournal(sender, j, dtLastTimestamp, conn, trans)
            If uljd IsNot Nothing Then
                ' If current_zone_timestamp is Nothing, the lifted comparison yields Nothing,
                ' which If treats as False. So .Value is only read when a value is present.
                If uljd.current_zone_timestamp > dtLastTimestamp Then
                    dtLastTimestamp = uljd.current_zone_timestamp.Value
                End If
                bdJ = uljd
            End If
        End If

        Return bdJ
    End Function
    ''' <summary>
    ''' Matches the end of TypeFullName against a fixed set of suffixes, and a type matching none
    ''' adds nothing. For a deleted object, the mapped record is still added but with deleted_at set
    ''' to the current UTC time, so deletion travels as data. Any exception other than cancellation
    ''' is logged and the function still returns True.
    ''' </summary>
    Private Function ProcessCCURESoftwareEvent(ByVal dso As CoreDSO, ByVal e As EventArgs, ByVal lst As List(Of BaseData),
                                           conn As DbConnection, trans As DbTransaction,
                                          ByRef sErr As String) As Boolean
        Dim bSuccess As Boolean = True
        Dim sender As Object = Me
        Try
            RaiseLoggedEvent(sender, "SoftwareEventHandler Object:" & dso.TypeFullName, LOG_TYPE.TRACE)
            If dso.TypeFullName.EndsWith("JournalLog") Then
                Dim aj As ActivityData = MapActivityData(Me, dso, conn, trans)
                If aj IsNot Nothing Then
                    lst.Add(aj)
                End If
            ElseIf dso.TypeFullName.EndsWith("PersonnelClearancePair") Then
                Dim gu As GroupUserData = MapGroupsUsersData(sender, dso, conn, trans)
                If gu IsNot Nothing Then
                    If TypeOf e Is ObjectDeletedEventArgs Then
                        gu.deleted_at = Now.ToUniversalTime()
                    End If
                    lst.Add(gu)
                End If
            ElseIf dso.TypeFullName.EndsWith("Personnel") Then
                ' These start as Nothing and are read after MapUserData, so only the badges and
                ' picture it places in them are queued with the user.
                Dim objPicture As PictureData = Nothing
                Dim objBadges As List(Of BaseData) = Nothing
                Dim lstAlarmUsers As List(Of BaseData) = Nothing
                Dim u As UserData = MapUserData(sender, dso, objBadges, lstAlarmUsers, objPicture, Nothing)
                If u IsNot Nothing Then

                    If m_bUsePersonnelTypeForCompany Then
                        ' Looks up the company from external_data_2, the same mapping used when
                        ' PersonnelType objects are turned into companies. When no company row
                        ' matches, the lookup returns -1.
                        u.company_id = g_dbConn.GetIDFromField(u.external_data_2, "companies", "external_id", -1, , conn, trans, )
                    End If

                    If TypeOf e Is ObjectDeletedEventArgs Then
                        u.deleted_at = Now.ToUniversalTime()
                    End If
                    lst.Add(u)

                    If objBadges IsNot Nothing AndAlso objBadges.Count > 0 Then
                        For Each bdb As BadgeData In objBadges
                            ' Looks up each badge's owner by its external_data, with -1 when no
                            ' users row matches, for example a person not yet stored. The
                            ' dependency loop below also registers every badge on u under user_id.
                            bdb.user_id = g_dbConn.GetIDFromField(bdb.external_data, "users", "external_id", -1)
                        Next
                        lst.AddRange(objBadges)
                        For Each bdb As BadgeData In objBadges
                            u.lstDependencies.Add(New BaseDataDependency("user_id", bdb, ""))
                        Next
                    End If

                    ' An extra badge's external ID is the user external ID joined to the setting.
                    ' For example, P123 and Card2 give P123_Card2. If such a badge is stored but
                    ' the mapper did not produce it this time, a record holding only its id,
                    ' external_id and deleted_at is queued to delete it.
                    If Not String.IsNullOrWhiteSpace(m_sAdditionalUDFForBadge) Then
                        Dim sBadgeExtID As String = u.external_id & "_" & m_sAdditionalUDFForBadge
                        Dim nBadgeID As Integer = g_dbConn.GetIDFromField(sBadgeExtID, "badges", "external_id", -1)
                        If nBadgeID <> -1 Then
                            Dim bAlreadyAdded As Boolean = False
                            If objBadges IsNot Nothing Then
                                For Each bi As BadgeData In objBadges
                                    If bi.external_id = sBadgeExtID Then
                                        bAlreadyAdded = True
                                        Exit For
                                    End If
                                Next
                            End If
                            If Not bAlreadyAdded Then
                                Dim bd As New BadgeData
                                bd.id = nBadgeID
                                bd.external_id = sBadgeExtID
                                bd.deleted_at = Now.ToUniversalTime()
                                lst.Add(bd)
                            End If
                        End If
                    End If

                    If objPicture IsNot Nothing Then
                        lst.Add(objPicture)

                        ' The link runs the other way from badges: the picture lists the user
                        ' under picture_id, whereas the user lists its badges under user_id.
                        objPicture.lstDependencies.Add(New BaseDataDependency("picture_id", u, ""))
                    End If

                    ' Occupancy is taken from the personnel object only when occupancy is pulled
                    ' and no journal subscription is active.
                    If m_bPullOccupancy And Not m_bSubscribedToJournalEvents Then
                        Dim uld As New UserLastZoneData
                        'Area Access
                        If (dso.Item("AreaID") IsNot DBNull.Value) AndAlso (dso.Item("AreaID") IsNot Nothing) AndAlso (dso.Item("AreaAccessTime") IsNot DBNull.Value) AndAlso (dso.Item("AreaAccessTime") IsNot Nothing) AndAlso (dso.Item("ObjectID") IsNot DBNull.Value) AndAlso (dso.Item("ObjectID") IsNot Nothing) Then
                            'Real Occupancy data
                            uld.external_id = GetExternalIDPrefix() & dso.Item("ObjectID")
                            ' The zone is found by its prefixed AreaID. An area with no zones row
                            ' gives current_zone_id -1.
                            Dim sZoneExternalId As String = GetExternalIDPrefix() & NullToString(dso.Item("AreaID"), "")
                            uld.current_zone_id = g_dbConn.GetIDFromField(sZoneExternalId, "zones", "external_id", -1)
                            uld.current_zone_timestamp = CDate(dso.Item("AreaAccessTime"))
                            uld.current_zone_timestamp = DateTime.SpecifyKind(uld.current_zone_timestamp.Value, DateTimeKind.Unspecified)
                            uld.last_seen_timestamp = uld.current_zone_timestamp
                            RaiseLoggedEvent(sender, "SoftwareEventHandler UserLastZone AFTER ObjectID = " & NullToString(dso.Item("ObjectID"), "") & " AreaID = " & sZoneExternalId, LOG_TYPE.TRACE)
                        ElseIf dso.Item("ObjectID") IsNot DBNull.Value AndAlso (dso.Item("AreaAccessTime") IsNot DBNull.Value) AndAlso (dso.Item("AreaAccessTime") IsNot Nothing) Then
                            uld.external_id = GetExternalIDPrefix() & dso.Item("ObjectID")
                            'Pulse Occupancy
                            uld.current_zone_id = -1
                            uld.current_zone_timestamp = CDate(dso.Item("AreaAccessTime"))
                            RaiseLoggedEvent(sender, "SoftwareEventHandler UserLastZone ObjectID = " & NullToString(dso.Item("ObjectID"), "") & "AreaID = " & NullToString(dso.Item("AreaID"), ""), LOG_TYPE.TRACE)
                        Else
                            ' Without an access time no occupancy record is made, and nothing is
                            ' added or linked below.
                            uld = Nothing
                        End If

                        If uld IsNot Nothing Then
                            lst.Add(uld)
                            u.lstDependencies.Add(New BaseDataDependency("user_id", uld, ""))
                        End If

                    End If
                End If
            ElseIf dso.TypeFullName.EndsWith("PersonnelBadgeData") Then
                Dim b As BadgeData = MapBadgeData(sender, dso, conn, trans)
                If b IsNot Nothing Then
                    If TypeOf e Is ObjectDeletedEventArgs Then
                        b.deleted_at = Now.ToUniversalTime()
                    End If
                    lst.Add(b)
                End If
            ElseIf dso.TypeFullName.EndsWith("Credential") Then
                Dim b As BadgeData = MapBadgeData(sender, dso, conn, trans)
                If b IsNot Nothing Then
                    If TypeOf e Is ObjectDeletedEventArgs Then
                        b.deleted_at = Now.ToUniversalTime()
                    End If
                    lst.Add(b)
                End If
            ElseIf dso.TypeFullName.EndsWith("Area") Then
                Dim z As ZoneData = MapZoneData(sender, dso)
                If z IsNot Nothing Then
                    If TypeOf e Is ObjectDeletedEventArgs Then
                        z.deleted_at = Now.ToUniversalTime()
                    End If
                    lst.Add(z)
                End If
            ElseIf dso.TypeFullName.EndsWith("Clearance") Then
                Dim g As GroupData = MapGroupData(sender, dso)
                If g IsNot Nothing Then
                    If TypeOf e Is ObjectDeletedEventArgs Then
                        g.deleted_at = Now.ToUniversalTime()
                    End If
                    lst.Add(g)
                End If
            ElseIf dso.TypeFullName.EndsWith("PersonnelType") Then
                ' PersonnelType objects are ignored unless personnel types stand in for companies,
                ' matching the company_id lookup in the Personnel branch.
                If m_bUsePersonnelTypeForCompany Then
                    Dim c As CompanyData = MapCompanyData(sender, dso)
                    If c IsNot Nothing Then
                        If TypeOf e Is ObjectDeletedEventArgs Then
                            c.deleted_at = Now.ToUniversalTime()
                        End If
                        lst.Add(c)
                    End If
                End If
            ElseIf dso.TypeFullName.EndsWith("TimeInterval") Then
                Dim tzi As TimezoneIntervalData = MapTimezoneIntervalData(sender, dso, conn, trans)
                If tzi IsNot Nothing Then
                    If TypeOf e Is ObjectDeletedEventArgs Then
                        tzi.deleted_at = Now.ToUniversalTime()
                    End If
                    lst.Add(tzi)
                End If
            End If

        Catch ex As OperationCanceledException
            ' Cancellation is passed on to the caller, while every other error is only logged
            ' below.
            Throw ex
        Catch ex As Exception
            ' Nothing is rolled back on error, so records added to lst before the exception stay
            ' in it.
            RaiseLoggedEvent(sender, "Error in SoftwareEventHandler for CC9K:" & vbCrLf & GetExceptionText(ex, 25), LOG_TYPE.CRITICAL)
        End Try
        Return bSuccess
    End Function

    ''' <summary>
    ''' Formats the message fields one per line. The secondary object goes through
    ''' GetObjectAttributes, which calls back here when that object is itself a
    ''' MessageProxyEventArgs, so nested messages are printed recursively.
    ''' </summary>
    Private Overloads Function GetMessageEventArgs(obj As MessageProxyEventArgs, sender As Object) As String

        Dim sOut As String = ""
        If obj Is Nothing Then
            Return "Null"
        End If
        sOut &= "Timestamp: " & obj.MessageTime & vbCrLf &
            "Message Type: " & obj.MessageType & vbCrLf &
            "State Code: " & obj.StateCode & vbCrLf &
            "Object Name: " & obj.ObjectName & vbCrLf &
            "Secondary Object: " & GetObjectAttributes(obj.SecondaryObject, Nothing) &
            vbCrLf
        sOut &= "Messages: "
        ' Entries that are Nothing are skipped, and every other message is written on its own
        ' line.
        For Each msg As Object In obj.messages
            If msg IsNot Nothing Then
                sOut &= msg.ToString & vbCrLf
            End If
        Next
        Return sOut
    End Function
    ''' <summary>
    ''' Dumps every public property by reflection. For a MessageProxyEventArgs, the formatted
    ''' message block is placed before its raw property list.
    ''' </summary>
    Private Overloads Function GetObjectAttributes(obj As Object, Optional sender As Object = Nothing) As String
        Dim sOut As String = ""
        If obj Is Nothing Then
            Return "Null"
        End If
        Dim oT As Type = obj.GetType()
        sOut &= "Object Type: " & oT.FullName & vbCrLf
        Dim props() As PropertyInfo = oT.GetProperties()

        If TypeOf (obj) Is MessageProxyEventArgs Then
            sOut &= GetMessageEventArgs(obj, sender)
        End If

        For Each prop As PropertyInfo In props
            Try
                Dim oValue As Object = prop.GetValue(obj, Nothing)
                ' Strings are excluded because they enumerate as characters. Without this check,
                ' "abc" would print as - a - b - c.
                If TypeOf (oValue) Is IEnumerable AndAlso
                    Not TypeOf (oValue) Is String Then
                    sOut &= prop.Name & ":"
                    For Each objValue As Object In CType(oValue, IEnumerable)
                        sOut &= " - " & objValue
                    Next
                    sOut &= vbCrLf
                Else
                    sOut &= prop.Name & ": " & If(oValue IsNot Nothing, oValue.ToString(), "null") & vbCrLf
                End If
            Catch ex As OperationCanceledException
                Throw ex
            Catch ex As Exception
                ' A getter that throws, for example an indexed property read with no index, leaves
                ' just the property name on its line, so one bad property does not stop the dump.
                sOut &= prop.Name & vbCrLf
            End Try
        Next
        Return sOut

    End Function
End Class
