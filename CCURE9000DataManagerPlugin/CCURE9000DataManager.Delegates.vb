' Declares delegate types nested in the data manager class: callbacks that map a DataRow to
' BaseData, some also given a connection and transaction, and callbacks that receive lists of
' updated or deleted records.
Imports Ralvaria.Utilities
Imports SQLImportDataManagerPlugin
Imports Ralvaria.DatabaseSync
Imports DataManagerBase
Imports Ralvaria.Models
Imports SoftwareHouse.CrossFire.Common.DataServiceLayer
Imports SoftwareHouse.CrossFire.Common.Core
Imports SoftwareHouse.CrossFire.Common.Objects
Imports SoftwareHouse.CrossFire.Common.ObjectDefinitions
Imports System.Windows.Forms

Partial Public Class CCURE9000DataManager

    Inherits SQLImportDataManager
    Public Delegate Function BaseDataDelegateMapData(sender As Object, dr As DataRow) As BaseData
    Public Delegate Sub DelegateRecordsUpdated(sender As Object, lst As List(Of BaseData))
    Public Delegate Sub DelegateRecordDeleted(sender As Object, lst As List(Of BaseData))
    Public Delegate Function BaseDataLookupTableDelegateMapData(sender As Object, dr As DataRow, conn As Common.DbConnection, trans As Common.DbTransaction) As BaseData
    ''' <summary>
    ''' Yields two results through the ByRef parameters d1 and d2 instead of a return value, so
    ''' callers read both after the call.
    ''' </summary>
    Public Delegate Sub BaseDataLookupTableTwoResultsDelegateMapData(sender As Object, dr As DataRow, conn As Common.DbConnection, trans As Common.DbTransaction, ByRef d1 As BaseData, ByRef d2 As BaseData)
    ''' <summary>
    ''' Like the lookup delegate above, with a Hashtable passed in as well.
    ''' </summary>
    Public Delegate Function BaseDataLookupWithHashTableDelegateMapData(sender As Object, dr As DataRow, ht As Hashtable, conn As Common.DbConnection, trans As Common.DbTransaction) As BaseData
End Class
