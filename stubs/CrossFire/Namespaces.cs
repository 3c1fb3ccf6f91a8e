// Stands in for the access-control server's client SDK (a plain in-process stand-in): namespaces the plug-in imports and uses no type from.
namespace SoftwareHouse.CrossFire.Common.CachedValue { internal class Placeholder { } }
namespace SoftwareHouse.CrossFire.Common.Events { internal class Placeholder { } }
namespace SoftwareHouse.CrossFire.Common.SearchEngineLayer { internal class Placeholder { } }
namespace SoftwareHouse.CrossFire.Common.Shared { internal class Placeholder { } }
namespace SoftwareHouse.CrossFire.Common.ObjectDefinitions { internal class Placeholder { } }
namespace SoftwareHouse.CrossFire.Common.ClientInterfaceLayer.ServerCommands { internal class Placeholder { } }
namespace SoftwareHouse.CrossFire.Peripheral { internal class Placeholder { } }
namespace SoftwareHouse.CrossFire.Device { internal class Placeholder { } }
namespace SoftwareHouse.CrossFire.Client.Core { internal class Placeholder { } }
namespace SoftwareHouse.NextGen.Common.DataTypes { internal class Placeholder { } }
namespace SoftwareHouse.NextGen.Common.SecurityObjectDefinitions { internal class Placeholder { } }
namespace SoftwareHouse.NextGen.LogViewer { internal class Placeholder { } }
