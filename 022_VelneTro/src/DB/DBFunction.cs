/*
 * Factory that maps a DBType value to a new MSSQL or ACCESS instance, returning null for any other
 * value.
 */
namespace VelneTro.DB
{
  public class DBFunction
  {
    public enum DBType { MSSQL, ACCESS };
    public static IDatabase GetDBObject(DBType pDBType)
    {
      switch (pDBType)
      {
        case DBType.MSSQL:
          return new MSSQL();
        case DBType.ACCESS:
          return new ACCESS();
        default:
          break;
      }

      return null;
    }
  }
}
