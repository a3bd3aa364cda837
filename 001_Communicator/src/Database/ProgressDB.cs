using System.Data.SQLite;

namespace Communicator.Database
{
    /// <summary>
    /// The progress rows that modules leave for their jobs.
    /// </summary>
    public class ProgressDB : SQLiteAdapter
    {
        public ProgressDB()
        {
            this.tableName = "progress";
        }

        /// <summary>
        /// Deletes the rows dated before the given yyyyMMddHHmmss date.
        /// </summary>
        public void Purge(string date)
        {
            Execute("DELETE FROM " + this.tableName + " WHERE date < @date", date);
        }

        /// <summary>
        /// Gives the space of deleted rows back to the file system.
        /// </summary>
        public void Vacuum()
        {
            Execute("VACUUM", string.Empty);
        }

        private void Execute(string command, string date)
        {
            using (SQLiteConnection conn = new SQLiteConnection(connectionString))
            {
                conn.Open();

                using SQLiteCommand cmd = new SQLiteCommand(command, conn);
                cmd.Parameters.AddWithValue("@date", date);
                cmd.ExecuteNonQuery();

                conn.Close();
            }
        }
    }
}
