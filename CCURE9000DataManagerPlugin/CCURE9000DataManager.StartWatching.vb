' Subscribes this data manager to server notifications about changes to a fixed set of
' access-control object types, plus journal messages when enabled, once the base class has started
' its own table watching. Every object registration sends created, changed and deleted
' notifications to SoftwareEventHandler with queued delivery, while journal messages go to
' JournalEventHandler. Queued software events later come back as serialized strings through
' ProcessMessageQueueSoftwareEventList. That method rebuilds the event's CoreDSO and EventArgs and
' hands them to ProcessCCURESoftwareEvent inside the caller's connection and transaction.
' PrintDSOObject renders a CoreDSO as text, one line per key.
Imports SoftwareHouse.CrossFire.Common.Core
Imports SoftwareHouse.CrossFire.Common.DataServiceLayer
Imports SoftwareHouse.CrossFire.Common.ClientInterfaceLayer
Imports SQLImportDataManagerPlugin
Imports Ralvaria.Models
Imports Ralvaria.Utilities
Imports Ralvaria.Utilities.Logging
Imports Ralvaria.Utilities.modGeneral
Imports SoftwareHouse.NextGen.Common.LogMessageFormats
Imports SoftwareHouse.NextGen.Common.SecurityObjects
Imports System.Data.SqlClient
Imports SoftwareHouse.CrossFire.Common.Objects
Imports SoftwareHouse.CrossFire.Common.EventServer
Imports SoftwareHouse.NextGen.Common.SecurityObjectDefinitions
Imports SoftwareHouse.CrossFire.Common.ObjectDefinitions
Imports System.Data.Common
Imports SoftwareHouse.CrossFire.Client.Core

Partial Public Class CCURE9000DataManager
    Inherits SQLImportDataManager

    ''' <summary>
    ''' Registers the notification groups in a fixed order: PersonnelClearancePair, Personnel,
    ''' Images, PersonnelBadgeData, Area, Credential, Clearance, then PersonnelType when enabled,
    ''' then TimeInterval, then Journal when enabled. Each group has its own Try, so a failure in
    ''' one group is logged and the next group is still attempted. An OperationCanceledException is
    ''' rethrown instead, which stops the sequence and leaves every later group unregistered.
    ''' </summary>
    Public Overrides Sub StartWatchingTables()
        ' The base class's watching is set up before any of the object-type callbacks below are
        ' registered.
        MyBase.StartWatchingTables()

        Me.RaiseLoggedEvent(Me, "Adding handlers for PersonnelClearancePair", LOG_TYPE.INFORMATION_MESSAGE)
        ' Inside one group the three calls run in sequence. If the Changed registration succeeds
        ' and the Created one throws, Deleted is never attempted, and that type stays partly
        ' registered.
        Try
            ' The string array limits the callback to objects whose full type name matches. The
            ' Changed, Created and Deleted registrations for a type all share
            ' SoftwareEventHandler, so that handler has to tell them apart by the EventArgs type
            ' it receives.
            ClientServerConnection.Instance.RegisterTypeClientCallback(GetType(ObjectChangedEventArgs), New String() {GetType(PersonnelClearancePair).FullName}, New EventHandler(AddressOf SoftwareEventHandler), NotificationReturn.Queue)
            ClientServerConnection.Instance.RegisterTypeClientCallback(GetType(ObjectCreatedEventArgs), New String() {GetType(PersonnelClearancePair).FullName}, New EventHandler(AddressOf SoftwareEventHandler), NotificationReturn.Queue)
            ClientServerConnection.Instance.RegisterTypeClientCallback(GetType(ObjectDeletedEventArgs), New String() {GetType(PersonnelClearancePair).FullName}, New EventHandler(AddressOf SoftwareEventHandler), NotificationReturn.Queue)
        Catch ex As OperationCanceledException
            ' Cancellation is passed up to the caller rather than being logged and skipped like
            ' other errors.
            Throw
        Catch ex As Exception
            ' The error is only logged, and the method carries on with the next type, so a caller
            ' cannot tell from the return that this type's notifications are missing.
            Me.RaiseLoggedEvent(Me, "Error Adding handlers for PersonnelClearancePair" + vbCrLf + GetExceptionText(ex, 25), LOG_TYPE.ERROR_MESSAGE)
        End Try

        'Show message
        Me.RaiseLoggedEvent(Me, "Adding handlers for Personnel", LOG_TYPE.INFORMATION_MESSAGE)
        Try
            ClientServerConnection.Instance.RegisterTypeClientCallback(GetType(ObjectChangedEventArgs), New String() {GetType(Personnel).FullName}, New EventHandler(AddressOf SoftwareEventHandler), NotificationReturn.Queue)
            ClientServerConnection.Instance.RegisterTypeClientCallback(GetType(ObjectCreatedEventArgs), New String() {GetType(Personnel).FullName}, New EventHandler(AddressOf SoftwareEventHandler), NotificationReturn.Queue)
            ClientServerConnection.Instance.RegisterTypeClientCallback(GetType(ObjectDeletedEventArgs), New String() {GetType(Personnel).FullName}, New EventHandler(AddressOf SoftwareEventHandler), NotificationReturn.Queue)
        Catch ex As OperationCanceledException
            Throw
        Catch ex As Exception
            Me.RaiseLoggedEvent(Me, "Error Adding handlers for Personnel" + vbCrLf + GetExceptionText(ex, 25), LOG_TYPE.ERROR_MESSAGE)
        End Try

        'Show message
        Me.RaiseLoggedEvent(Me, "Adding handlers Personnel Images", LOG_TYPE.INFORMATION_MESSAGE)
        Try
            ClientServerConnection.Instance.RegisterTypeClientCallback(GetType(ObjectChangedEventArgs), New String() {GetType(Images).FullName}, New EventHandler(AddressOf SoftwareEventHandler), NotificationReturn.Queue)
            ClientServerConnection.Instance.RegisterTypeClientCallback(GetType(ObjectCreatedEventArgs), New String() {GetType(Images).FullName}, New EventHandler(AddressOf SoftwareEventHandler), NotificationReturn.Queue)
            ClientServerConnection.Instance.RegisterTypeClientCallback(GetType(ObjectDeletedEventArgs), New String() {GetType(Images).FullName}, New EventHandler(AddressOf SoftwareEventHandler), NotificationReturn.Queue)
        Catch ex As OperationCanceledException
            Throw
        Catch ex As Exception
            Me.RaiseLoggedEvent(Me, "Error Adding handlers for Images" + vbCrLf + GetExceptionText(ex, 25), LOG_TYPE.ERROR_MESSAGE)
        End Try

        'Show message
        Me.RaiseLoggedEvent(Me, "Adding handlers for PersonnelBadgeData", LOG_TYPE.INFORMATION_MESSAGE)
        Try
            ClientServerConnection.Instance.RegisterTypeClientCallback(GetType(ObjectChangedEventArgs), New String() {GetType(PersonnelBadgeData).FullName}, New EventHandler(AddressOf SoftwareEventHandler), NotificationReturn.Queue)
            ClientServerConnection.Instance.RegisterTypeClientCallback(GetType(ObjectCreatedEventArgs), New String() {GetType(PersonnelBadgeData).FullName}, New EventHandler(AddressOf SoftwareEventHandler), NotificationReturn.Queue)
            ClientServerConnection.Instance.RegisterTypeClientCallback(GetType(ObjectDeletedEventArgs), New String() {GetType(PersonnelBadgeData).FullName}, New EventHandler(AddressOf SoftwareEventHandler), NotificationReturn.Queue)
        Catch ex As OperationCanceledException
            Throw
        Catch ex As Exception
            Me.RaiseLoggedEvent(Me, "Error Adding handlers for PersonnelBadgeData" + vbCrLf + GetExceptionText(ex, 25), LOG_TYPE.ERROR_MESSAGE)
        End Try

        'Show message
        Me.RaiseLoggedEvent(Me, "Adding handlers for Area", LOG_TYPE.INFORMATION_MESSAGE)
        Try
            ClientServerConnection.Instance.RegisterTypeClientCallback(GetType(ObjectChangedEventArgs), New String() {GetType(Area).FullName}, New EventHandler(AddressOf SoftwareEventHandler), NotificationReturn.Queue)
            ClientServerConnection.Instance.RegisterTypeClientCallback(GetType(ObjectCreatedEventArgs), New String() {GetType(Area).FullName}, New EventHandler(AddressOf SoftwareEventHandler), NotificationReturn.Queue)
            ClientServerConnection.Instance.RegisterTypeClientCallback(GetType(ObjectDeletedEventArgs), New String() {GetType(Area).FullName}, New EventHandler(AddressOf SoftwareEventHandler), NotificationReturn.Queue)
        Catch ex As OperationCanceledException
            Throw
        Catch ex As Exception
            Me.RaiseLoggedEvent(Me, "Error Adding handlers for Area" + vbCrLf + GetExceptionText(ex, 25), LOG_TYPE.ERROR_MESSAGE)
        End Try

        'Show message
        Me.RaiseLoggedEvent(Me, "Adding handlers for Credential", LOG_TYPE.INFORMATION_MESSAGE)
        Try
            ClientServerConnection.Instance.RegisterTypeClientCallback(GetType(ObjectChangedEventArgs), New String() {GetType(Credential).FullName}, New EventHandler(AddressOf SoftwareEventHandler), NotificationReturn.Queue)
            ClientServerConnection.Instance.RegisterTypeClientCallback(GetType(ObjectCreatedEventArgs), New String() {GetType(Credential).FullName}, New EventHandler(AddressOf SoftwareEventHandler), NotificationReturn.Queue)
            ClientServerConnection.Instance.RegisterTypeClientCallback(GetType(ObjectDeletedEventArgs), New String() {GetType(Credential).FullName}, New EventHandler(AddressOf SoftwareEventHandler), NotificationReturn.Queue)
        Catch ex As OperationCanceledException
            Throw
        Catch ex As Exception
            Me.RaiseLoggedEvent(Me, "Error Adding handlers for Credential" + vbCrLf + GetExceptionText(ex, 25), LOG_TYPE.ERROR_MESSAGE)
        End Try

        'Show message
        Me.RaiseLoggedEvent(Me, "Adding handlers for Clearance", LOG_TYPE.INFORMATION_MESSAGE)
        Try
            ClientServerConnection.Instance.RegisterTypeClientCallback(GetType(ObjectChangedEventArgs), New String() {GetType(Clearance).FullName}, New EventHandler(AddressOf SoftwareEventHandler), NotificationReturn.Queue)
            ClientServerConnection.Instance.RegisterTypeClientCallback(GetType(ObjectCreatedEventArgs), New String() {GetType(Clearance).FullName}, New EventHandler(AddressOf SoftwareEventHandler), NotificationReturn.Queue)
            ClientServerConnection.Instance.RegisterTypeClientCallback(GetType(ObjectDeletedEventArgs), New String() {GetType(Clearance).FullName}, New EventHandler(AddressOf SoftwareEventHandler), NotificationReturn.Queue)
        Catch ex As OperationCanceledException
            Throw
        Catch ex As Exception
            Me.RaiseLoggedEvent(Me, "Error Adding handlers for Clearance" + vbCrLf + GetExceptionText(ex, 25), LOG_TYPE.ERROR_MESSAGE)
        End Try

        ' PersonnelType notifications are registered only when m_bUsePersonnelTypeForCompany is
        ' set. Otherwise changes to that type produce no callback at all.
        If m_bUsePersonnelTypeForCompany Then
            'Show message
            Me.RaiseLoggedEvent(Me, "Adding handlers for PersonnelType", LOG_TYPE.INFORMATION_MESSAGE)
            Try
                ClientServerConnection.Instance.RegisterTypeClientCallback(GetType(ObjectChangedEventArgs), New String() {GetType(PersonnelType).FullName}, New EventHandler(AddressOf SoftwareEventHandler), NotificationReturn.Queue)
                ClientServerConnection.Instance.RegisterTypeClientCallback(GetType(ObjectCreatedEventArgs), New String() {GetType(PersonnelType).FullName}, New EventHandler(AddressOf SoftwareEventHandler), NotificationReturn.Queue)
                ClientServerConnection.Instance.RegisterTypeClientCallback(GetType(ObjectDeletedEventArgs), New String() {GetType(PersonnelType).FullName}, New EventHandler(AddressOf SoftwareEventHandler), NotificationReturn.Queue)
            Catch ex As OperationCanceledException
                Throw
            Catch ex As Exception
                Me.RaiseLoggedEvent(Me, "Error Adding handlers for PersonnelType" + vbCrLf + GetExceptionText(ex, 25), LOG_TYPE.ERROR_MESSAGE)
            End Try
        End If

        'Show message
        Me.RaiseLoggedEvent(Me, "Adding handlers for TimeInterval", LOG_TYPE.INFORMATION_MESSAGE)
        Try
            ClientServerConnection.Instance.RegisterTypeClientCallback(GetType(ObjectChangedEventArgs), New String() {GetType(TimeInterval).FullName}, New EventHandler(AddressOf SoftwareEventHandler), NotificationReturn.Queue)
            ClientServerConnection.Instance.RegisterTypeClientCallback(GetType(ObjectCreatedEventArgs), New String() {GetType(TimeInterval).FullName}, New EventHandler(AddressOf SoftwareEventHandler), NotificationReturn.Queue)
            ClientServerConnection.Instance.RegisterTypeClientCallback(GetType(ObjectDeletedEventArgs), New String() {GetType(TimeInterval).FullName}, New EventHandler(AddressOf SoftwareEventHandler), NotificationReturn.Queue)
        Catch ex As OperationCanceledException
            Throw
        Catch ex As Exception
            Me.RaiseLoggedEvent(Me, "Error Adding handlers for TimeInterval" + vbCrLf + GetExceptionText(ex, 25), LOG_TYPE.ERROR_MESSAGE)
        End Try

        ' Journal registration depends on m_bSubscribedToJournalEvents and comes after all
        ' object-type registrations.
        If m_bSubscribedToJournalEvents Then
            'Show message
            Me.RaiseLoggedEvent(Me, "Adding handlers for Journal", LOG_TYPE.INFORMATION_MESSAGE)
            Try
                ' Unlike the object registrations, this one passes Nothing instead of a list of
                ' type names and uses a different handler, JournalEventHandler.
                ClientServerConnection.Instance.RegisterTypeClientCallback(GetType(MessageProxyEventArgs), Nothing, New EventHandler(AddressOf JournalEventHandler), NotificationReturn.Queue)
            Catch ex As OperationCanceledException
                Throw
            Catch ex As Exception
                Me.RaiseLoggedEvent(Me, "Error Adding handlers for Journal" + vbCrLf + GetExceptionText(ex, 25), LOG_TYPE.ERROR_MESSAGE)
            End Try

        End If

        ' This message is logged even when one or more groups above failed and logged an error.
        Me.RaiseLoggedEvent(Me, "Done Adding handlers", LOG_TYPE.INFORMATION_MESSAGE)
    End Sub


    ''' <summary>
    ''' Builds one line per key of the DSO, and checks each value in this order: Nothing, DBNull,
    ''' exact Byte() type, then anything else. For example, a 1024-byte array under key Photo gives
    ''' "Photo: Byte Array of size 1024", and a string value Smith under key Name gives "Name:
    ''' Smith". Byte arrays are reported by size only, so their contents never appear in the text.
    ''' </summary>
    Private Function PrintDSOObject(ByVal dso As CoreDSO) As String
        Dim sb As New System.Text.StringBuilder

        For Each key As String In dso.Keys
            ' Each key has its own Try, so an exception from reading or converting one value
            ' becomes an "Error with Key:" line and the remaining keys are still printed.
            Try
                ' The Nothing test must come first, because the GetType and ToString calls in the
                ' later branches would throw on a null value.
                If dso.Item(key) Is Nothing Then
                    sb.AppendLine(key + ": NULL")
                ElseIf dso.Item(key) Is DBNull.Value Then
                    sb.AppendLine(key + ": DBNULL")
                ElseIf dso.Item(key).GetType Is GetType(Byte()) Then
                    sb.AppendLine(key & ": Byte Array of size " & dso.Item(key).Length)
                Else
                    sb.AppendLine(key + ": " + dso.Item(key).ToString)
                End If
            Catch ex As OperationCanceledException
                ' Cancellation is rethrown rather than written into the output as a key error.
                Throw
            Catch ex As Exception
                sb.AppendLine("Error with Key:" + key + " " + ex.Message)
            End Try
        Next

        ' A DSO with no keys returns an empty string.
        Return sb.ToString
    End Function


    ''' <summary>
    ''' Entry point for one queued software event. The return value, lst and sErr all come straight
    ''' from ProcessCCURESoftwareEvent, and conn and trans are passed through unchanged, so all
    ''' database work for the event runs in the caller's transaction.
    ''' </summary>
    Public Overrides Function ProcessMessageQueueSoftwareEventList(ByVal obj As Object, ByRef lst As List(Of BaseData), ByVal conn As DbConnection, ByVal trans As DbTransaction, ByRef sErr As String) As Boolean

        ' obj must be the serialized string form of the event. CStr fails on a value that cannot
        ' convert to a string, and CType throws InvalidCastException if the deserialized object is
        ' not a CC9KSWEvent. Either failure surfaces as an exception rather than a False return.
        Dim swEvent As CC9KSWEvent = CType(Me.DeserializeSoftwareEventObject(CStr(obj)), CC9KSWEvent)
        ' The DSO is held as Object here and only cast to CoreDSO in the call below, so a payload
        ' of another type fails at that point.
        Dim dso As Object = swEvent.dso ' CoreDSO
        Dim e As EventArgs = swEvent.e

        ' The rebuilt DSO and EventArgs are passed together so the shared processor can tell
        ' created, changed and deleted events apart.
        Return ProcessCCURESoftwareEvent(CType(dso, CoreDSO), e, lst, conn, trans, sErr)

    End Function

End Class
