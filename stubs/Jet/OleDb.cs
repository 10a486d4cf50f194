// Stand-in for the Access database engine: System.Data.OleDb over the Jet library (SQLite). Each consuming
// C# project compiles this file (it wins over System.Data.dll's types; NoWarn CS0436) and references Jet.csproj.
using Jet;

namespace System.Data.OleDb
{
    public class OleDbConnection : JetConnection
    {
        public OleDbConnection() { }
        public OleDbConnection(string connectionString) : base(connectionString) { }
    }

    public class OleDbCommand : JetCommand<OleDbConnection, OleDbParameterCollection>
    {
        public OleDbCommand() { }
        public OleDbCommand(string cmdText) : base(cmdText) { }
        public OleDbCommand(string cmdText, OleDbConnection connection) : base(cmdText, connection) { }
    }

    public class OleDbParameter : JetParameter
    {
        public OleDbParameter() { }
        public OleDbParameter(string name, object value) : base(name, value) { }
    }

    public class OleDbParameterCollection : JetParameterCollection<OleDbParameter> { }

    public class OleDbDataAdapter : JetDataAdapter
    {
        public OleDbDataAdapter() { }
        public OleDbDataAdapter(OleDbCommand selectCommand) : base(selectCommand) { }
    }

    public static class OleDbSchemaGuid
    {
        public static readonly Guid Tables = JetSchema.Tables;
        public static readonly Guid Columns = JetSchema.Columns;
    }
}
