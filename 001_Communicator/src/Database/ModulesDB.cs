using Communicator.Models;
using System.Data.SQLite;

namespace Communicator.Database
{
    /// <summary>
    /// The module programs, one row for each action that a module serves.
    /// </summary>
    public class ModulesDB : SQLiteAdapter
    {
        public ModulesDB()
        {
            this.tableName = "modules";
        }

        /// <summary>
        /// Returns null when no module serves the action.
        /// </summary>
        public ModulesModel? GetModuleByAction(string action)
        {
            ModulesModel? model = null;
            var sql = "SELECT tid,name,action,path,version,wait_for_answer,prozess_id,typ,time_stamp,answer_layout,start_layout,progress_layout FROM " +
                this.tableName + " WHERE action=@action";

            using (SQLiteConnection conn = new SQLiteConnection(connectionString))
            {
                conn.Open();

                using SQLiteCommand cmd = new SQLiteCommand(sql, conn);
                cmd.Parameters.AddWithValue("@action", action);

                using (SQLiteDataReader reader = cmd.ExecuteReader())
                {
                    if (reader.Read())
                    {
                        model = new ModulesModel
                        {
                            tid = reader.GetInt32(0),
                            name = reader.GetString(1),
                            action = reader.GetString(2),
                            path = reader.GetString(3),
                            version = reader.GetInt32(4),
                            waitForAnswer = reader.GetInt32(5),
                            prozessID = reader.GetInt32(6),
                            typ = reader.GetInt32(7),
                            timeStamp = reader.GetString(8),
                            answerLayout = reader.GetString(9),
                            startLayout = reader.GetString(10),
                            progressLayout = reader.GetString(11),
                        };
                    }
                }
                conn.Close();
            }

            return model;
        }
    }
}
