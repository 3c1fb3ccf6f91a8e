Imports System.IO
Imports CCURE9000DataManagerPlugin
Imports DataManagerBase
Imports Ralvaria.Models
Imports Ralvaria.Models.modXPEModelDataTypes
Imports Ralvaria.Utilities
Imports XPressEntry

''' <summary>
''' The host's part: reads the settings file, creates the data manager, runs one job and prints
''' the log lines and the records that were stored.
''' Usage: ExampleHost.exe settings-file command [args]. XPE_DB is the database connection string.
''' </summary>
Module Program
    Private m_sSettingsFile As String
    ''' <summary>
    ''' Filled from the settings file and handed to SetSettings. SaveSetting keeps it in step with
    ''' the file, and the settings command prints it.
    ''' </summary>
    Private m_htSettings As New Hashtable

    Function Main(args As String()) As Integer
        ' Exit codes are 2 for bad usage, 1 when the job fails and 0 when it succeeds.
        If args.Length < 2 Then
            Console.WriteLine("usage: ExampleHost.exe <settings-file> <command> [args]")
            Return 2
        End If
        m_sSettingsFile = args(0)
        For Each sLine As String In File.ReadAllLines(m_sSettingsFile)
            Dim i As Integer = sLine.IndexOf("="c)
            ' Each line is split at its first equals sign and both sides are trimmed, so
            ' "journal_hours = 24" stores "24" under journal_hours. Lines starting with # or with
            ' nothing before the sign are skipped, and a repeated key keeps its last value.
            If i > 0 AndAlso Not sLine.StartsWith("#") Then m_htSettings(sLine.Substring(0, i).Trim) = sLine.Substring(i + 1).Trim
        Next

        Dim dm As New CCURE9000DataManager()
        AddHandler dm.LoggedEvent, Sub(sender As Object, sMessage As String, eLogType As Logging.LOG_TYPE) Console.WriteLine("[" & eLogType.ToString & "] " & sMessage)
        AddHandler dm.RecordsStored, AddressOf PrintRecords
        ' The handlers are attached before SetSettings and before any job, so log lines, stored
        ' records and table-state changes from the run reach the console or the file.
        AddHandler dm.TableStateChanged, AddressOf SaveSetting
        dm.SetSettings(m_htSettings, New cDb(Environment.GetEnvironmentVariable("XPE_DB")))
        ' The host checks the server connection before any job, as its status poll does.
        dm.GetStatus(dm, "")
        dm.StartWatchingTables()
        Dim result As ErrorResult = RunCommand(dm, args(1), args.Skip(2).ToArray())
        dm.ProcessMessageQueue(dm)
        dm.StopWatchingTables()
        Console.WriteLine(If(result.bRet, "OK", "FAILED: " & result.sErr))
        Return If(result.bRet, 0, 1)
    End Function

    Private Function RunCommand(dm As CCURE9000DataManager, sCommand As String, args As String()) As ErrorResult
        Dim sErr As String = ""
        Select Case sCommand
            Case "status"
                Return New ErrorResult(dm.GetStatus(dm, sErr), sErr)
            Case "test-personnel"
                Return PrintTable(dm.TestGetPersonnel(dm))
            Case "test-badges"
                Return PrintTable(dm.TestGetBadges())
            Case "full-sync"
                ' The error text is left empty for these jobs. UpdateActivities and
                ' UpdatePartialTables log their own failure lines.
                Return New ErrorResult(dm.UpdateTables(dm), "")
            Case "partial-sync"
                Return New ErrorResult(dm.UpdatePartialTables(dm), "")
            Case "activities"
                Return New ErrorResult(dm.UpdateActivities(dm), "")
            Case "occupancy"
                Return New ErrorResult(dm.UpdateOccupancy(dm), "")
            Case "add-activity"
                ' reader-id user-id badge-no granted [door-id [start-zone end-zone [notes]]]
                Dim a As New BadgeActivityData With {.reader_id = args(0), .user_id = CInt(args(1)), .badge_no = args(2), .entry_granted = CBool(args(3)), .timestamp = DateTime.UtcNow}
                If args.Length > 4 Then a.door_id = CInt(args(4))
                If args.Length > 6 Then
                    a.zone_start_id = CInt(args(5))
                    a.zone_end_id = CInt(args(6))
                End If
                If args.Length > 7 Then a.notes = args(7)
                Dim res As ACTIVITY_RESULT = dm.AddActivity(a, dm, sErr)
                Console.WriteLine("AddActivity: " & res.ToString)
                ' Only HIT_PROCESSED_SUCCESSFUL counts as success. Any other result fails the run
                ' with the returned sErr.
                Return New ErrorResult(res = ACTIVITY_RESULT.HIT_PROCESSED_SUCCESSFUL, sErr)
            Case "udfs"
                Dim lst As List(Of String) = dm.GetTableDataFields(modDataManagerEnums.LISTS.UDFS)
                If lst IsNot Nothing Then Console.WriteLine(String.Join(Environment.NewLine, lst))
                Return New ErrorResult(lst IsNot Nothing, "")
            Case "settings"
                Dim res As System.Windows.Forms.DialogResult = dm.ShowSettingsForm()
                For Each sKey As String In m_htSettings.Keys
                    ' Keys print in Hashtable order, which is not the file order.
                    Console.WriteLine(sKey & "=" & CStr(m_htSettings(sKey)))
                Next
                Return New ErrorResult(res = System.Windows.Forms.DialogResult.OK, res.ToString)
        End Select
        Return New ErrorResult(False, "unknown command " & sCommand)
    End Function

    Private Function PrintTable(dt As DataTable) As ErrorResult
        ' TestGetPersonnel and TestGetBadges return Nothing when the connection check fails or the
        ' server gives no collection, and that ends here as a failure.
        If dt Is Nothing Then Return New ErrorResult(False, "no table returned")
        For Each row As DataRow In dt.Rows
            ' Byte arrays such as images print as a placeholder instead of their type name.
            Console.WriteLine(String.Join(" | ", row.ItemArray.Select(Function(o) If(TypeOf o Is Byte(), "<bytes>", o.ToString))))
        Next
        Return New ErrorResult()
    End Function

    Private Sub PrintRecords(sender As Object, sTable As String, lst As List(Of BaseData), bRemoved As Boolean)
        ' bRemoved only picks the wording. Each record is listed by its external_id.
        Console.WriteLine(sTable & If(bRemoved, " removed: ", " stored: ") & String.Join(", ", lst.Select(Function(r) r.external_id)))
    End Sub

    ''' <summary>
    ''' A table-state change (last_activity_sync) is written back to the settings file, so the
    ''' next run resumes from it.
    ''' </summary>
    Private Sub SaveSetting(sender As Object, sKey As String, oValue As Object)
        ' DateTime values are written as yyyy-MM-dd HH:mm:ss, which drops fractions of a second.
        ' Other values go through CStr.
        Dim sValue As String = If(TypeOf oValue Is DateTime, CDate(oValue).ToString("yyyy-MM-dd HH:mm:ss"), CStr(oValue))
        m_htSettings(sKey) = sValue
        ' Only lines that start exactly with key= are dropped, and the new line is appended at the
        ' end. A line written as "last_activity_sync = ..." with spaces survives, but the loader
        ' still takes the appended line, because later keys overwrite earlier ones.
        Dim lines As List(Of String) = File.ReadAllLines(m_sSettingsFile).Where(Function(l) Not l.StartsWith(sKey & "=")).ToList()
        lines.Add(sKey & "=" & sValue)
        File.WriteAllLines(m_sSettingsFile, lines)
    End Sub
End Module
