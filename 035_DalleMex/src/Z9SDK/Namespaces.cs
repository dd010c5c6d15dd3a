// Namespaces that files of this folder import and that hold no types of their own.
namespace UCommon.Services { }
namespace UCommon.Logging { }
namespace UCommon.GlobalClasses { }
namespace UCommon.General.DynamicForms { }
namespace UCommon.Extension { }
namespace UCommon.Diagnostics { }
namespace UCommon.Db { }
namespace UCommon.Database { }
namespace UCommon.Auth { }
namespace UCommon.Api { }
namespace DalleMex.Z9Driver { }
