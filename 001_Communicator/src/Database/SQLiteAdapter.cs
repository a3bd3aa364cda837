using Communicator.Helper;
using System.Data.SQLite;

namespace Communicator.Database
{
    /// <summary>
    /// Base of the table classes: the table name and the connection string of the database file.
    /// </summary>
    public class SQLiteAdapter
    {
        protected string tableName = string.Empty;
        protected string connectionString;

        public SQLiteAdapter()
        {
            CreateDataBase();
            connectionString = "Data Source=" + FileHelper.GetDataBasePath();
        }

        /// <summary>
        /// Creates the database from Database/schema.sql when the file is missing.
        /// </summary>
        public static void CreateDataBase()
        {
            string path = FileHelper.GetDataBasePath();
            if (File.Exists(path))
            {
                return;
            }

            using (SQLiteConnection conn = new SQLiteConnection("Data Source=" + path))
            {
                conn.Open();

                using SQLiteCommand cmd = new SQLiteCommand(File.ReadAllText(Path.Combine(AppContext.BaseDirectory, "Database", "schema.sql")), conn);
                cmd.ExecuteNonQuery();

                // the crm template ships beside the program, so its path is known only here
                using SQLiteCommand template = new SQLiteCommand("INSERT INTO print_ini (section, name, value, editable) VALUES ('crm', 'crm_file_template', @value, 0)", conn);
                template.Parameters.AddWithValue("@value", Path.Combine(AppContext.BaseDirectory, "Database", "crm_template.txt"));
                template.ExecuteNonQuery();

                conn.Close();
            }
        }
    }
}
