using System;
using System.Configuration;
using Mono.Data.Sqlite;

namespace Cybevex.Controller
{
    /// <summary>
    /// Stores connector settings types. Registering an id again replaces its row, so each id
    /// keeps one row.
    /// </summary>
    public static class ConnectorSettingsTypeController
    {
        public static void RegisterConnectorSettingsType(Guid id, string description, string category)
        {
            Database.Execute("INSERT OR REPLACE INTO ConnectorSettingsTypes (ConnectorSettingsTypeId, Description, Category) VALUES (@p0, @p1, @p2)",
                id, description, category);
        }
    }

    /// <summary>
    /// Stores the element types of a connector settings type, one row per element type id.
    /// </summary>
    public static class ConnectorSettingsElementTypeController
    {
        public static void RegisterConnectorSettingsElementType(Guid elementTypeId, Guid settingsTypeId, string description, bool obfuscateDisplay, int sortOrder, string elementValue, bool isRequired)
        {
            Database.Execute("INSERT OR REPLACE INTO ConnectorSettingsElementTypes (ConnectorSettingsElementTypeId, ConnectorSettingsTypeId, Description, ObfuscateDisplay, SortOrder, ElementValue, IsRequired) VALUES (@p0, @p1, @p2, @p3, @p4, @p5, @p6)",
                elementTypeId, settingsTypeId, description, obfuscateDisplay, sortOrder, elementValue, isRequired);
        }
    }

    /// <summary>
    /// Runs a statement against the SQLite database named by the "ConnectionString" connection
    /// string, binding the values as @p0, @p1, ... (guids as text).
    /// </summary>
    internal static class Database
    {
        internal static void Execute(string sql, params object[] values)
        {
            using (var connection = new SqliteConnection(ConfigurationManager.ConnectionStrings["ConnectionString"].ConnectionString))
            using (var command = new SqliteCommand(sql, connection))
            {
                for (int i = 0; i < values.Length; i++)
                    command.Parameters.AddWithValue("@p" + i, values[i] is Guid ? values[i].ToString() : values[i]);
                connection.Open();
                command.ExecuteNonQuery();
            }
        }
    }
}
