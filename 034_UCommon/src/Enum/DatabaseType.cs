/*
 * Codes are explicit and out of order; Access is 2, and 3 has no member.
 */
using System;
namespace UCommon.Enum
{
    public enum DatabaseType : int
    {
        Undefined = 0,
        SqlServer = 1,
        MariaDB = 4,
        PostgreSql = 5,
        Access = 2,
    }
}
