Imports System.Windows.Forms
Imports Ralvaria.Utilities

''' <summary>
''' Settings dialog: the keys that SetSettings reads, with their values, in a two-column grid.
''' OK writes the edited values back into the settings; Cancel leaves them as they were.
''' </summary>
Public Class frmCCURE9000DataManager
    Inherits Form

    ''' <summary>
    ''' The grid shows these keys in this order. Both pull_data_manager_occupancy and the legacy
    ''' update_occupancy are listed, because SetSettings can read either one.
    ''' </summary>
    Private Shared ReadOnly m_aSettingKeys As String() = {"server_ip", "session_port", "stream_port", "journal_hours", "min_journal_hours",
        "trigger_admit_status_changes", "additional_udf_for_badge", "use_chuid_badge", "trim_chuid", "map_visitor_fields",
        "use_personnel_type_for_company", "set_clearance_group", "reader_filter", "door_filter", "default_clearance_user_profile",
        "dm_default_user_profile", "ignore_disabled_personnel", "ccure_client_path", "no_images", "pull_data_manager_occupancy",
        "update_occupancy", "enable_sql_imports", "partial_sync_import", "full_sync_import", "innometriks_field", "customFields",
        "loop_through_groups", "enable_pagination", "pagination_size", "last_activity_sync", "subscribe_journal", "verbose_journal_log"}

    ''' <summary>
    ''' With AllowUserToAddRows off, the grid holds exactly one row per listed key, so the
    ''' write-back loop never meets a blank new-entry row with no key.
    ''' </summary>
    Private grdSettings As New DataGridView With {.Name = "grdSettings", .Dock = DockStyle.Fill, .AllowUserToAddRows = False, .RowHeadersVisible = False}

    Public Function ShowCCURE9000DataSetup(htSettings As Hashtable, dbConn As cDb) As DialogResult
        Text = "CCURE 9000 Data Manager Settings"
        Width = 600
        Height = 500
        grdSettings.Columns.Add("key", "Setting")
        grdSettings.Columns.Add("value", "Value")
        ' The key column is read-only, so each row always writes back to the key it was loaded
        ' from.
        grdSettings.Columns(0).ReadOnly = True
        grdSettings.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill
        For Each sKey As String In m_aSettingKeys
            ' An absent key shows as an empty cell. Any other value shows through its ToString, so
            ' an Integer 8999 appears as 8999.
            grdSettings.Rows.Add(sKey, If(htSettings(sKey) Is Nothing, "", htSettings(sKey).ToString))
        Next

        Dim btnOK As New Button With {.Name = "btnOK", .Text = "OK", .DialogResult = DialogResult.OK}
        Dim btnCancel As New Button With {.Name = "btnCancel", .Text = "Cancel", .DialogResult = DialogResult.Cancel}
        Dim pnlButtons As New FlowLayoutPanel With {.Dock = DockStyle.Bottom, .FlowDirection = FlowDirection.RightToLeft, .AutoSize = True}
        ' With right-to-left flow, Cancel is added first and sits at the right edge, with OK to
        ' its left.
        pnlButtons.Controls.AddRange({btnCancel, btnOK})
        Controls.Add(grdSettings)
        Controls.Add(pnlButtons)
        AcceptButton = btnOK
        CancelButton = btnCancel

        Dim result As DialogResult = ShowDialog()
        If result = DialogResult.OK Then
            ' EndEdit commits a cell that is still being edited; without it, the typed value would
            ' not be read by the loop below.
            grdSettings.EndEdit()
            ' A key that was absent stays absent while its value is left empty.
            For Each row As DataGridViewRow In grdSettings.Rows
                Dim sValue As String = If(row.Cells(1).Value Is Nothing, "", row.Cells(1).Value.ToString)
                ' Each kept value is stored as a String, so a port loaded as the Integer 8999
                ' comes back as "8999", which SetSettings converts again with CInt.
                If sValue <> "" OrElse htSettings.ContainsKey(row.Cells(0).Value) Then htSettings(row.Cells(0).Value) = sValue
            Next
        End If
        Return result
    End Function
End Class
