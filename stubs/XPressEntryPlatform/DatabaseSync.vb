' Stands in for the program's platform assembly: the SQL import (Ralvaria.DatabaseSync).
Imports System.Data.Common
Imports MySqlConnector
Imports Ralvaria.Utilities

Namespace Ralvaria.DatabaseSync

    ' Runs each mapping's import_sql on the source database and writes the rows into the program
    ' database's table_name, matched on external_id. Source types served: MySQL/MariaDB.
    Public Class cStartupImportData
        Public Event LoggedEvent(sender As Object, sMessage As String, eLogType As LOG_TYPE)

        Public Property DataRowMappings As DataRowCollection
        Public Property Enabled As Boolean

        Private m_sConnectionType As String
        Private m_sConnectionString As String
        Private m_dbConn As cDb

        Public Sub New(oConnectionType As Object, sConnectionString As String, dbConn As cDb)
            m_sConnectionType = NullToString(oConnectionType, "")
            m_sConnectionString = sConnectionString
            m_dbConn = dbConn
        End Sub

        Public Function RunFullImport(sender As Object) As Boolean
            If Not Enabled Then Return False
            If DataRowMappings Is Nothing Then Return False
            If m_sConnectionType.ToLower <> "mysql" AndAlso m_sConnectionType.ToLower <> "mariadb" Then
                RaiseEvent LoggedEvent(sender, "Import: unknown connection type '" & m_sConnectionType & "'", LOG_TYPE.LOG_ERROR)
                Return False
            End If
            Dim sTable As String = ""
            Try
                Using src As New MySqlConnection(m_sConnectionString), dst As DbConnection = m_dbConn.CreateDbConnection()
                    src.Open()
                    dst.Open()
                    For Each mdr As DataRow In DataRowMappings
                        sTable = NullToString(mdr("table_name"), "")
                        RaiseEvent LoggedEvent(sender, "Import into " & sTable & " started", LOG_TYPE.LOG_INFO)
                        Dim dt As New DataTable
                        Using da As New MySqlDataAdapter(NullToString(mdr("import_sql"), ""), src)
                            da.Fill(dt)
                        End Using
                        If Not dt.Columns.Contains("external_id") Then Throw New InvalidOperationException("import_sql gives no external_id column")
                        For Each r As DataRow In dt.Rows
                            Dim ht As New Dictionary(Of String, Object)
                            For Each c As DataColumn In dt.Columns
                                ht(c.ColumnName) = r(c)
                            Next
                            StoreRow(dst, sTable, ht, -1)
                        Next
                        RaiseEvent LoggedEvent(sender, "Import into " & sTable & " finished: " & dt.Rows.Count & " rows", LOG_TYPE.LOG_INFO)
                    Next
                End Using
            Catch ex As Exception
                RaiseEvent LoggedEvent(sender, "Import into " & sTable & " failed: " & GetExceptionText(ex, 25), LOG_TYPE.LOG_ERROR)
                Return False
            End Try
            Return True
        End Function
    End Class

End Namespace
