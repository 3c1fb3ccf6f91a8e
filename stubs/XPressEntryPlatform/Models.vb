' Stands in for the program's platform assembly: the data models (Ralvaria.Models).
Namespace Ralvaria.Models

    Public Class BaseData
        Public id As Integer = -1
        Public external_id As String
        Public external_data As String
        Public external_data_2 As String
        Public deleted_at As Nullable(Of DateTime)
        Public lstDependencies As New List(Of BaseDataDependency)
    End Class

    ' After the owner is stored, its id (or its field sOwnerField) is written into the dependent's field sFieldName.
    Public Class BaseDataDependency
        Public sFieldName As String
        Public objDependent As BaseData
        Public sOwnerField As String

        Public Sub New(sFieldName As String, objDependent As BaseData, sOwnerField As String)
            Me.sFieldName = sFieldName
            Me.objDependent = objDependent
            Me.sOwnerField = sOwnerField
        End Sub
    End Class

    Public Class UserData
        Inherits BaseData
        Public active As Boolean = True
        Public first_name As String
        Public last_name As String
        Public mi As String
        Public is_visitor As Boolean
        Public is_host As Boolean
        Public host_id As Integer = -1
        Public company_id As Integer = -1
        Public picture_id As Integer = -1
        Public guid As String
        Public htCustomFields As New Hashtable
    End Class

    Public Class BadgeData
        Inherits BaseData
        Public user_id As Integer = -1
        Public badge_no As String
        Public facility_code As String
        Public invalid As String
        Public activation_date As Nullable(Of DateTime)
        Public expiration_date As Nullable(Of DateTime)
    End Class

    Public Class PictureData
        Inherits BaseData
        Public picture As Byte()
    End Class

    Public Class CompanyData
        Inherits BaseData
        Public name As String
    End Class

    Public Class GroupData
        Inherits BaseData
        Public name As String
    End Class

    Public Class GroupUserData
        Inherits BaseData
        Public user_id As Integer = -1
        Public group_id As Integer = -1
    End Class

    Public Class GroupZoneData
        Inherits BaseData
        Public group_id As Integer = -1
        Public zone_id As Integer = -1
    End Class

    Public Class GroupReaderData
        Inherits BaseData
        Public group_id As Integer = -1
        Public reader_id As Integer = -1
        Public timezone_id As Integer = -1
    End Class

    Public Class ZoneData
        Inherits BaseData
        Public name As String
        Public description As String
    End Class

    Public Class TimezoneData
        Inherits BaseData
        Public name As String
    End Class

    Public Class TimezoneIntervalData
        Inherits BaseData
        Public timezone_id As Integer = -1
        Public sunday As Boolean
        Public monday As Boolean
        Public tuesday As Boolean
        Public wednesday As Boolean
        Public thursday As Boolean
        Public friday As Boolean
        Public saturday As Boolean
        Public start_time As DateTime
        Public end_time As DateTime
    End Class

    Public Class UDFData
        Inherits BaseData
        Public name As String
    End Class

    Public Class DoorData
        Inherits BaseData
        Public name As String
        Public zone_1_id As Integer = -1
        Public zone_2_id As Integer = -1
        Public external_entry_reader_id As Integer = -1
        Public external_exit_reader_id As Integer = -1
    End Class

    Public Class ReaderData
        Inherits BaseData
        Public name As String
        Public guid As String
        Public door_id As Integer = -1
    End Class

    Public Class UserLastZoneData
        Inherits BaseData
        Public current_zone_id As Integer = -1
        Public current_zone_timestamp As Nullable(Of DateTime)
        Public last_seen_timestamp As Nullable(Of DateTime)
    End Class

    Public Class ActivityData
        Inherits BaseData
        Public reader_id As Integer = -1
        Public door_id As Integer = -1
        Public zone_start_id As Integer = -1
        Public zone_end_id As Integer = -1
        Public user_id As Integer = -1
        Public user_name As String
        Public badge_no As String
        Public entry_granted As Boolean
        Public timestamp As DateTime
        Public notes As String
        Public full_text As String
    End Class

    Public Class BadgeActivityData
        Inherits ActivityData
    End Class

    Public Class MusterActivityData
        Inherits ActivityData
    End Class

    Public Class VerifyActivityData
        Inherits ActivityData
    End Class

    Public Module modXPEModelDataTypes
        Public Enum ACTIVITY_RESULT
            HIT_PROCESSED_SUCCESSFUL = 0
            ACTIVITY_RESULT_SUCCESS = 0
            ACTIVITY_RESULT_CONNECTION_ERROR = 1
            ACTIVITY_RESULT_RETRY = 2
            ERASED_RECORD = 3
            UNKNOWN_NON_CRITICAL_ERROR = 4
            UNKNOWN_CRITICAL_ERROR = 5
        End Enum
    End Module

End Namespace
