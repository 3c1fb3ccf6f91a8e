' Stands in for the program's platform assembly: the database layer and helpers (Ralvaria.Utilities), on MariaDB through MySqlConnector.
Imports System.Data.Common
Imports MySqlConnector

Namespace Ralvaria.Utilities

    Public Class cDb
        Private m_sConnectionString As String

        Public Sub New(sConnectionString As String)
            m_sConnectionString = sConnectionString
        End Sub

        ' A new, unopened connection; "" gives one to the program database.
        Public Function CreateDbConnection(Optional sConnectionString As String = "") As DbConnection
            Dim csb As New MySqlConnectionStringBuilder(If(String.IsNullOrEmpty(sConnectionString), m_sConnectionString, sConnectionString))
            csb.IgnoreCommandTransaction = True
            Return New MySqlConnection(csb.ConnectionString)
        End Function

        Public Function NewDbParameter(sName As String, eType As DbType, oValue As Object) As DbParameter
            Dim p As New MySqlParameter("@" & sName, If(oValue, DBNull.Value))
            p.DbType = eType
            Return p
        End Function

        ' Runs fn on a command for sSQL. The connection is conn, trans's or a new one; one that was closed is opened and closed again.
        Private Function Run(Of T)(sSQL As String, lstParams As List(Of DbParameter), conn As DbConnection, trans As DbTransaction,
                                   sConnectionString As String, fn As Func(Of DbCommand, T), ByRef sErr As String, oOnError As T) As T
            Dim c As DbConnection = Nothing
            Dim bOpened As Boolean = False
            Try
                c = If(conn, If(trans IsNot Nothing, trans.Connection, CreateDbConnection(sConnectionString)))
                If c.State <> ConnectionState.Open Then
                    c.Open()
                    bOpened = True
                End If
                Using cmd As DbCommand = c.CreateCommand()
                    cmd.CommandText = sSQL
                    cmd.Transaction = trans
                    If lstParams IsNot Nothing Then
                        For Each p As DbParameter In lstParams
                            cmd.Parameters.Add(p)
                        Next
                    End If
                    Dim oRes As T = fn(cmd)
                    cmd.Parameters.Clear()
                    Return oRes
                End Using
            Catch ex As Exception
                sErr = GetExceptionText(ex, 25)
                Return oOnError
            Finally
                If c IsNot Nothing Then
                    If bOpened Then c.Close()
                    If conn Is Nothing AndAlso trans Is Nothing Then c.Dispose()
                End If
            End Try
        End Function

        Private Shared Function Fill(cmd As DbCommand) As DataTable
            Dim dt As New DataTable
            Using da As New MySqlDataAdapter(CType(cmd, MySqlCommand))
                da.Fill(dt)
            End Using
            Return dt
        End Function

        Private Shared Function Scalar(cmd As DbCommand) As Object
            Dim o As Object = cmd.ExecuteScalar()
            Return If(o Is DBNull.Value, Nothing, o)
        End Function

        Public Function GetDataTableBySQL(sSQL As String, Optional conn As DbConnection = Nothing, Optional trans As DbTransaction = Nothing, Optional ByRef sErr As String = "") As DataTable
            Return Run(Of DataTable)(sSQL, Nothing, conn, trans, "", AddressOf Fill, sErr, Nothing)
        End Function

        Public Function GetDataTableBySQL(sSQL As String, lstParams As List(Of DbParameter), Optional conn As DbConnection = Nothing, Optional trans As DbTransaction = Nothing, Optional ByRef sErr As String = "") As DataTable
            Return Run(Of DataTable)(sSQL, lstParams, conn, trans, "", AddressOf Fill, sErr, Nothing)
        End Function

        Public Function GetDataRowsBySQL(sSQL As String, Optional conn As DbConnection = Nothing, Optional trans As DbTransaction = Nothing, Optional ByRef sErr As String = "") As DataRowCollection
            Dim dt As DataTable = GetDataTableBySQL(sSQL, conn, trans, sErr)
            Return If(dt Is Nothing, Nothing, dt.Rows)
        End Function

        ' Returns the number of rows changed, or -1 with the error in sErr.
        Public Function ExecuteNonQuery(sSQL As String, Optional ByRef sErr As String = "") As Integer
            Return Run(Of Integer)(sSQL, Nothing, Nothing, Nothing, "", Function(cmd) cmd.ExecuteNonQuery(), sErr, -1)
        End Function

        ' Returns the first column of the first row, or Nothing when there is none or on error.
        Public Function ExecuteScalarQuery(sSQL As String, ByRef sErr As String, Optional conn As DbConnection = Nothing, Optional trans As DbTransaction = Nothing, Optional sConnectionString As String = "") As Object
            Return Run(Of Object)(sSQL, Nothing, conn, trans, sConnectionString, AddressOf Scalar, sErr, Nothing)
        End Function

        ' The id of the first row of sTable whose sField is sValue, else iDefault. Deleted rows count only with bIncludeDeleted.
        Public Function GetIDFromField(sValue As String, sTable As String, sField As String, iDefault As Integer, Optional bIncludeDeleted As Boolean = False,
                                       Optional conn As DbConnection = Nothing, Optional trans As DbTransaction = Nothing, Optional bCaseSensitive As Boolean = False) As Integer
            Dim sSQL As String = $"SELECT id FROM `{sTable}` WHERE `{sField}` = {If(bCaseSensitive, "BINARY ", "")}@value" &
                If(bIncludeDeleted, "", " AND deleted_at IS NULL") & " ORDER BY id LIMIT 1"
            Dim o As Object = Run(Of Object)(sSQL, New List(Of DbParameter)({NewDbParameter("value", DbType.String, sValue)}), conn, trans, "", AddressOf Scalar, "", Nothing)
            Return If(o Is Nothing, iDefault, CInt(o))
        End Function

        ' sReturnField of the first row of sTable whose sMatchField is sValue, else oDefault.
        Public Function GetFieldFromField(sValue As String, sTable As String, sReturnField As String, oDefault As Object, Optional conn As DbConnection = Nothing, Optional trans As DbTransaction = Nothing,
                                          Optional sMatchField As String = "external_id", Optional sConnectionString As String = "") As Object
            Dim sSQL As String = $"SELECT `{sReturnField}` FROM `{sTable}` WHERE `{sMatchField}` = @value ORDER BY id LIMIT 1"
            Dim o As Object = Run(Of Object)(sSQL, New List(Of DbParameter)({NewDbParameter("value", DbType.String, sValue)}), conn, trans, sConnectionString, AddressOf Scalar, "", Nothing)
            Return If(o, oDefault)
        End Function

        Public Function GetFieldFromID(iID As Integer, sTable As String, sField As String, Optional oDefault As Object = "", Optional conn As DbConnection = Nothing, Optional trans As DbTransaction = Nothing) As Object
            Dim o As Object = Run(Of Object)($"SELECT `{sField}` FROM `{sTable}` WHERE id = @id", New List(Of DbParameter)({NewDbParameter("id", DbType.Int32, iID)}), conn, trans, "", AddressOf Scalar, "", Nothing)
            Return If(o, oDefault)
        End Function
    End Class

    ' Writes rows into the program database for the stored records and the import.
    Friend Module modDbStore
        Private m_htColumns As New Hashtable

        Friend Function NewCommand(conn As DbConnection, sSQL As String, ParamArray aValues() As Object) As DbCommand
            Dim cmd As DbCommand = conn.CreateCommand()
            cmd.CommandText = sSQL
            For i As Integer = 0 To aValues.Length - 1
                Dim p As DbParameter = cmd.CreateParameter()
                p.ParameterName = "@p" & i
                p.Value = If(aValues(i) Is Nothing OrElse (TypeOf aValues(i) Is DateTime AndAlso CDate(aValues(i)) = DateTime.MinValue), DBNull.Value, aValues(i))
                cmd.Parameters.Add(p)
            Next
            Return cmd
        End Function

        Friend Function Execute(conn As DbConnection, sSQL As String, ParamArray aValues() As Object) As Integer
            Using cmd As DbCommand = NewCommand(conn, sSQL, aValues)
                Return cmd.ExecuteNonQuery()
            End Using
        End Function

        ' The lower-case column names of sTable.
        Friend Function GetColumns(conn As DbConnection, sTable As String) As List(Of String)
            Dim sKey As String = conn.Database & "." & sTable
            SyncLock m_htColumns
                If m_htColumns.ContainsKey(sKey) Then Return m_htColumns(sKey)
            End SyncLock
            Dim lst As New List(Of String)
            Using cmd As DbCommand = NewCommand(conn, "SELECT column_name FROM information_schema.columns WHERE table_schema = DATABASE() AND table_name = @p0", sTable)
                Using r As DbDataReader = cmd.ExecuteReader()
                    While r.Read()
                        lst.Add(r.GetString(0).ToLower)
                    End While
                End Using
            End Using
            If lst.Count = 0 Then Throw New InvalidOperationException("No table " & sTable & " in the program database")
            SyncLock m_htColumns
                m_htColumns(sKey) = lst
            End SyncLock
            Return lst
        End Function

        ' Updates the row of sTable with the same external_id (or, without one, id iID), else inserts one, and returns its id.
        ' Only the values whose keys name a column of the table are written; updated_at is set to NOW().
        Friend Function StoreRow(conn As DbConnection, sTable As String, htValues As Dictionary(Of String, Object), iID As Integer) As Integer
            Dim cols As List(Of String) = GetColumns(conn, sTable)
            Dim names As List(Of String) = htValues.Keys.Where(Function(k) cols.Contains(k.ToLower) AndAlso k.ToLower <> "id" AndAlso k.ToLower <> "updated_at").ToList
            Dim vals As List(Of Object) = names.Select(Function(k) htValues(k)).ToList
            Dim bUpdatedAt As Boolean = cols.Contains("updated_at")
            Dim sExtKey As String = htValues.Keys.FirstOrDefault(Function(k) k.ToLower = "external_id")
            If sExtKey IsNot Nothing AndAlso htValues(sExtKey) IsNot Nothing AndAlso htValues(sExtKey) IsNot DBNull.Value Then
                Using cmd As DbCommand = NewCommand(conn, $"SELECT id FROM `{sTable}` WHERE external_id = @p0 ORDER BY id LIMIT 1", htValues(sExtKey))
                    Dim o As Object = cmd.ExecuteScalar()
                    iID = If(o Is Nothing OrElse o Is DBNull.Value, -1, CInt(o))
                End Using
            End If
            If iID > 0 Then
                Dim sets As List(Of String) = names.Select(Function(k, i) $"`{k}` = @p{i}").ToList
                If bUpdatedAt Then sets.Add("updated_at = NOW()")
                vals.Add(iID)
                If sets.Count > 0 Then Execute(conn, $"UPDATE `{sTable}` SET {String.Join(", ", sets)} WHERE id = @p{names.Count}", vals.ToArray)
                Return iID
            End If
            Dim sCols As String = String.Join(", ", names.Select(Function(k) $"`{k}`")) & If(bUpdatedAt, If(names.Count > 0, ", ", "") & "updated_at", "")
            Dim sVals As String = String.Join(", ", names.Select(Function(k, i) $"@p{i}")) & If(bUpdatedAt, If(names.Count > 0, ", ", "") & "NOW()", "")
            Using cmd As DbCommand = NewCommand(conn, $"INSERT INTO `{sTable}` ({sCols}) VALUES ({sVals})", vals.ToArray)
                cmd.ExecuteNonQuery()
                Return CInt(CType(cmd, MySqlCommand).LastInsertedId)
            End Using
        End Function
    End Module

    Public Module modGeneral
        ' The message of ex and of its inner exceptions, iDepth levels at most.
        Public Function GetExceptionText(ex As Exception, Optional iDepth As Integer = 25) As String
            Dim sb As New System.Text.StringBuilder
            While ex IsNot Nothing AndAlso iDepth > 0
                If sb.Length > 0 Then sb.Append(vbCrLf & "Inner: ")
                sb.Append(ex.GetType.Name & ": " & ex.Message)
                ex = ex.InnerException
                iDepth -= 1
            End While
            Return sb.ToString
        End Function

        Private Function IsNull(o As Object) As Boolean
            Return o Is Nothing OrElse o Is DBNull.Value
        End Function

        Public Function NullToString(o As Object, sDefault As String) As String
            Return If(IsNull(o), sDefault, o.ToString)
        End Function

        Public Function NullToBool(o As Object, bDefault As Boolean) As Boolean
            If IsNull(o) Then Return bDefault
            Try
                Return CBool(o)
            Catch ex As InvalidCastException
                Return bDefault
            End Try
        End Function

        Public Function NullToBoolean(o As Object) As Boolean
            Return NullToBool(o, False)
        End Function

        Public Function NullToInteger(o As Object, iDefault As Integer) As Integer
            If IsNull(o) Then Return iDefault
            Try
                Return CInt(o)
            Catch ex As Exception When TypeOf ex Is InvalidCastException OrElse TypeOf ex Is OverflowException
                Return iDefault
            End Try
        End Function

        Public Function NullToInt(o As Object, iDefault As Integer) As Integer
            Return NullToInteger(o, iDefault)
        End Function

        ' DateTime.MinValue when o is null.
        Public Function NullToDate(o As Object) As DateTime
            Return If(IsNull(o), DateTime.MinValue, CDate(o))
        End Function
    End Module

    Public Module Logging
        ' Names of one level share its value.
        Public Enum LOG_TYPE
            LOG_ERROR = 1
            [ERROR] = 1
            ERR = 1
            ERROR_MESSAGE = 1
            MESSAGE_ERROR = 1
            CRITICAL = 1
            WRN = 2
            LOG_INFO = 4
            LOG_INFORMATION = 4
            INFORMATION_MESSAGE = 4
            Info = 4
            MESSAGE = 4
            RESULTS = 4
            LOG_GOOD = 4
            SYSTEM = 4
            DISK_AND_EVENT_LOG = 4
            LOG_ONLY = 4
            DEBUG = 8
            MESSAGE_DEBUG = 8
            TRACE = 16
            LOG_DEBUG_EXTENDED = 16
            DISK_AND_EVENT_LOG_VERBOSE = 16
        End Enum
    End Module

End Namespace
