// Stand-in for SQL Server: System.Data.SqlClient's names for the SqlServer library (SQLite). Each consuming C# project
// compiles this file (LangVersion 10, NoWarn CS0436) and references SqlServer.csproj. The names are aliases, not
// subclasses, so that a connection made in one project (VelneTro's MSSQL) is the SqlConnection of another (CalreNia).
// SqlConnectionStringBuilder, SqlBulkCopyOptions and SqlDbType stay the framework's.
global using SqlConnection = SqlServer.SqlConnection;
global using SqlCommand = SqlServer.SqlCommand;
global using SqlParameter = SqlServer.SqlParameter;
global using SqlDataAdapter = SqlServer.SqlDataAdapter;
global using SqlTransaction = SqlServer.SqlTransaction;
global using SqlBulkCopy = SqlServer.SqlBulkCopy;

namespace System.Data.SqlClient
{
    // The same for the names written out in full (System.Data.SqlClient.SqlCommand).
    internal class SqlCommand : SqlServer.SqlCommand { }

    internal class SqlDataAdapter : SqlServer.SqlDataAdapter { }
}
