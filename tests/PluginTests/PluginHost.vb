Imports System.IO
Imports CCURE9000DataManagerPlugin
Imports MySqlConnector
Imports Ralvaria.Utilities
Imports SoftwareHouse.CrossFire.Common.ClientInterfaceLayer
Imports Xunit

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Hosts the plug-in as the program does: a fresh test database with the schema, a copy of the
''' sample server store (CROSSFIRE_DATA), and the sample settings handed to SetSettings.
''' </summary>
Public Class PluginHost
    Implements IDisposable

    Public Shared ReadOnly ConnectionString As String = If(Environment.GetEnvironmentVariable("XPE_TEST_DB"), "Server=127.0.0.1;User ID=xpe;Password=xpe;Database=xpe_test")
    Public Shared ReadOnly RepoDir As String = FindRepoDir(AppDomain.CurrentDomain.BaseDirectory)
    Public ReadOnly StoreFile As String = Path.Combine(Path.GetTempPath(), "crossfire-test-" & Process.GetCurrentProcess().Id & ".xml")
    Public ReadOnly db As New cDb(ConnectionString)
    Public ReadOnly Settings As New Hashtable
    Public dm As CCURE9000DataManager
    Private m_bWatching As Boolean

    Public Sub New()
        Dim b As New MySqlConnectionStringBuilder(ConnectionString)
        Dim sDatabase As String = b.Database
        b.Database = ""
        Using c As New MySqlConnection(b.ConnectionString)
            c.Open()
            Using cmd As New MySqlCommand($"DROP DATABASE IF EXISTS `{sDatabase}`; CREATE DATABASE `{sDatabase}`; USE `{sDatabase}`;" &
                                          File.ReadAllText(Path.Combine(RepoDir, "XPressEntry", "schema.sql")), c)
                cmd.ExecuteNonQuery()
            End Using
        End Using
        File.Copy(Path.Combine(RepoDir, "example", "crossfire.xml"), StoreFile, True)
        Disconnect()
        Environment.SetEnvironmentVariable("CROSSFIRE_DATA", StoreFile)
        For Each sLine As String In File.ReadAllLines(Path.Combine(RepoDir, "example", "settings.txt"))
            Dim i As Integer = sLine.IndexOf("="c)
            If i > 0 AndAlso Not sLine.StartsWith("#") Then Settings(sLine.Substring(0, i)) = sLine.Substring(i + 1)
        Next
    End Sub

    ''' <summary>Creates the plug-in and hands it the settings, with these key/value pairs changed.</summary>
    Public Function Start(ParamArray keyValues As Object()) As CCURE9000DataManager
        For i As Integer = 0 To keyValues.Length - 1 Step 2
            Settings(keyValues(i)) = keyValues(i + 1)
        Next
        StopWatching()
        dm = New CCURE9000DataManager()
        dm.SetSettings(Settings, db)
        Return dm
    End Function

    ''' <summary>Connects to the server as the host's status check does (jobs that don't connect themselves need it).</summary>
    Public Sub Connect()
        Dim sErr As String = ""
        Assert.True(dm.GetStatus(dm, sErr), sErr)
    End Sub

    Public Sub Watch()
        dm.StartWatchingTables()
        m_bWatching = True
    End Sub

    Public Sub StopWatching()
        If m_bWatching Then dm.StopWatchingTables()
        m_bWatching = False
    End Sub

    ''' <summary>Changes the server store file; the plug-in's next connect reads it.</summary>
    Public Sub EditStore(edit As Action(Of DataSet))
        Dim ds As DataSet = Store()
        edit(ds)
        ds.WriteXml(StoreFile, XmlWriteMode.WriteSchema)
        Disconnect()
    End Sub

    ''' <summary>Drops the server connection, so the plug-in's next status check connects again.</summary>
    Public Shared Sub Disconnect()
        ClientServerConnection.Instance.ChangeUriAndConnect(New Uri("net.tcp://nosuchserver.invalid:1/"))
    End Sub

    ''' <summary>The server store as it is in its file now.</summary>
    Public Function Store() As DataSet
        Dim ds As New DataSet
        ds.ReadXml(StoreFile)
        Return ds
    End Function

    Public Function Rows(sSQL As String) As DataRowCollection
        Dim sErr As String = ""
        Dim r As DataRowCollection = db.GetDataRowsBySQL(sSQL, Nothing, Nothing, sErr)
        Assert.True(r IsNot Nothing, sErr)
        Return r
    End Function

    ''' <summary>Each row of the query as one line, its columns joined by sSeparator.</summary>
    Public Function Lines(sSQL As String, Optional sSeparator As String = "|") As String()
        Return Rows(sSQL).Cast(Of DataRow).Select(Function(r) String.Join(sSeparator, r.ItemArray)).ToArray()
    End Function

    ''' <summary>The rows of the query as one string, columns joined by "," and rows by ";".</summary>
    Public Function Text(sSQL As String) As String
        Return String.Join(";", Lines(sSQL, ","))
    End Function

    Public Function Value(sSQL As String) As Object
        Dim r As DataRowCollection = Rows(sSQL)
        Return If(r.Count = 0, Nothing, r(0)(0))
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        StopWatching()
    End Sub

    Private Shared Function FindRepoDir(sDir As String) As String
        Do Until File.Exists(Path.Combine(sDir, "BackEnd.slnx"))
            sDir = Path.GetDirectoryName(sDir.TrimEnd(Path.DirectorySeparatorChar))
        Loop
        Return sDir
    End Function
End Class
