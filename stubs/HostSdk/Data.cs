// Stands for the host program's SDK: case packages, their in-memory storage, and the model interface.
using System;
using System.Collections.Generic;

namespace PA.InfraLib
{
    public enum DescripCategories { IM, EnterpriseWeChat, WeChatSubscription }
}

namespace PA.InfraLib.Interface
{
    public interface IModel { string SourceApp { get; set; } }
}

namespace PA.InfraLib.Files
{
    public enum DeletedState { Normal, Deleted, Restore }

    public class FileNode { public string AbsolutePath { get; set; } }
}

namespace PA.InfraLib.Data
{
    /// <summary>One piece of evidence handed to the modules; it holds its shared storage.</summary>
    public class CasePackage
    {
        private readonly SharedPackage _shared = new SharedPackage();
        public PackageEntity Entity { get; set; } = new PackageEntity();
        public SharedPackage ToSharedPackage() => _shared;
    }

    public class PackageEntity { public string PackageId { get; set; } }

    public class SharedPackage
    {
        private readonly StorageProvider _storage = new StorageProvider();
        public StorageProvider GetStorageProvider() => _storage;
    }

    /// <summary>One table per stored type.</summary>
    public class StorageProvider
    {
        private readonly Dictionary<Type, TableProvider> _tables = new Dictionary<Type, TableProvider>();
        public TableProvider GetTableProvider(Type type)
        {
            lock (_tables)
            {
                if (!_tables.TryGetValue(type, out var table)) _tables.Add(type, table = new TableProvider());
                return table;
            }
        }
    }

    /// <summary>Rows of one table: a row is inserted once and updated only once stored.</summary>
    public class TableProvider
    {
        public List<object> Rows { get; } = new List<object>();

        public void InsertRange(IEnumerable<object> rows)
        {
            lock (Rows)
                foreach (var row in rows)
                {
                    if (Rows.Contains(row)) throw new InvalidOperationException("Row already stored.");
                    Rows.Add(row);
                }
        }

        public void UpdateRange(IEnumerable<object> rows)
        {
            lock (Rows)
                foreach (var row in rows)
                    if (!Rows.Contains(row)) throw new InvalidOperationException("Row not stored.");
        }
    }
}
