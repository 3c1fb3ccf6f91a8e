// Stands in for the access-control server's client SDK (a plain in-process stand-in): the security object types.
using System;
using SoftwareHouse.CrossFire.Common.DataServiceLayer;

namespace SoftwareHouse.NextGen.Common.SecurityObjects
{
    public enum DoorAdmitStatus { None, Entry, Exit }

    public class Personnel : DataServiceObject
    {
        public ObjectKey AreaKey { set => SetProperty("AreaID", value.ObjectID); }
        public DateTime AreaAccessTime { get => Get<DateTime>("AreaAccessTime"); set => SetProperty("AreaAccessTime", value); }
    }

    public class Images : DataServiceObject
    {
        public bool Primary => Get<bool>("Primary");
        public int ParentID => Get<int>("ParentID");
        public byte[] Image => Get<byte[]>("Image");
    }

    public class PersonnelType : DataServiceObject
    {
        public bool CanBeVisitor => Get<bool>("CanBeVisitor");
    }

    public class CHUIDFormat : DataServiceObject
    {
        public int ObjectID => Get<int>("ObjectID");
        public int CHUIDLength => Get<int>("CHUIDLength");
    }

    public class Door : DataServiceObject
    {
        public DoorAdmitStatus AdmitStatus { get => (DoorAdmitStatus)Get<int>("AdmitStatus"); set => SetProperty("AdmitStatus", value); }
        public string Name => Get<string>("Name");
    }

    public class iStarDoor : Door { }

    public class Credential : DataServiceObject { }

    public class PersonnelClearancePair : DataServiceObject { }

    public class PersonnelBadgeData : DataServiceObject { }

    public class Clearance : DataServiceObject { }

    public class ClearanceDoors : DataServiceObject { }

    public class Area : DataServiceObject { }

    public class TimeInterval : DataServiceObject { }

    public class ScheduleItem : DataServiceObject { }

    public class Reader : DataServiceObject { }

    public class JournalLog : DataServiceObject { }

    public class DoorAreaLink : DataServiceObject { }
}
