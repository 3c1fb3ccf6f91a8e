' Stands in for the program's API service (XPressEntryAPIServiceInterface): doors, readers, handhelds and reader streams.
Imports Ralvaria.Models

Namespace XPressEntryAPIServiceInterface

    Public Class cXPressEntryAPIServiceInterface
        Public Doors As New List(Of DoorData)
        Public Readers As New List(Of ReaderData)
        Public Handhelds As New List(Of ReaderData)
        Private m_streams As New List(Of ReaderData)

        Public Event ReaderStreamConnected As EventHandler(Of ReaderData)
        Public Event ReaderStreamDisconnected As EventHandler(Of ReaderData)
        Public Event ReaderDoorChanged As EventHandler(Of ReaderData)

        ' Like a remote service, it hands out copies, so a caller's cache changes only through the events.
        Private Shared Function Copy(r As ReaderData) As ReaderData
            Return New ReaderData With {.id = r.id, .external_id = r.external_id, .external_data = r.external_data, .name = r.name, .guid = r.guid, .door_id = r.door_id}
        End Function

        Private Shared Function CopyAll(lst As IEnumerable(Of ReaderData)) As List(Of ReaderData)
            Return lst.Select(AddressOf Copy).ToList()
        End Function

        Public Function GetAllDoors(ByRef sErr As String) As List(Of DoorData)
            Return New List(Of DoorData)(Doors)
        End Function

        Public Function GetAllHandhelds(ByRef sErr As String) As List(Of ReaderData)
            Return CopyAll(Handhelds)
        End Function

        Public Function GetExternalReadersForPanel(iPanelID As Integer, ByRef sErr As String) As List(Of ReaderData)
            Return CopyAll(Readers.Where(Function(r) r.external_id.StartsWith(iPanelID & ":")))
        End Function

        Public Function GetConnectedReaderStreams() As List(Of ReaderData)
            Return CopyAll(m_streams)
        End Function

        Public Sub ConnectReaderStream(rdr As ReaderData)
            m_streams.Add(Copy(rdr))
            RaiseEvent ReaderStreamConnected(Me, Copy(rdr))
        End Sub

        Public Sub DisconnectReaderStream(guid As String)
            Dim rdr As ReaderData = m_streams.Find(Function(r) r.guid = guid)
            If rdr Is Nothing Then Return
            m_streams.Remove(rdr)
            RaiseEvent ReaderStreamDisconnected(Me, Copy(rdr))
        End Sub

        ' Moves a connected stream, and the reader or handheld it belongs to, to another door.
        Public Sub ChangeReaderDoor(guid As String, doorId As Integer)
            Dim rdr As ReaderData = m_streams.Find(Function(r) r.guid = guid)
            If rdr Is Nothing Then Return
            rdr.door_id = doorId
            For Each r As ReaderData In Readers.Concat(Handhelds)
                If r.guid = guid Then r.door_id = doorId
            Next
            RaiseEvent ReaderDoorChanged(Me, Copy(rdr))
        End Sub
    End Class

End Namespace
