// Namespaces that the files name in a using and that hold nothing they use.
namespace ObraBex.Data { }
namespace ObraBex.DataAccess { }
namespace ObraBex.DataAccessACCDB { }
namespace ObraBex.Entity { }
namespace ObraBex.Utility { }
namespace MideVik.DAO { }
