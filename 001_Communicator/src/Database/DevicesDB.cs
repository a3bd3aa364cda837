/*
 * Stores and reads device rows in the "devices" SQLite table, using the connectionString and
 * tableName it inherits from SQLiteAdapter. Each method opens its own connection, runs one
 * statement and closes the connection again, so calls share no connection state. Rows go in one at
 * a time with named parameters. They come back as a full list of DevicesModel objects ordered by
 * tid, and the table can be emptied in one statement.
 */
using Communicator.Models;
using System.Data.SQLite;

namespace Communicator.Database
{
    public class DevicesDB : SQLiteAdapter
    {

        public DevicesDB()
        {
            // Must be set here, because every statement in this class concatenates tableName into
            // its SQL text.
            this.tableName = "devices";
        }

        public void AddDevice(DevicesModel model)
        {
            // tid is not in the column list, so its value comes from the table definition; only
            // the table name is concatenated and every value goes through a parameter.
            var command =
                "INSERT INTO " + this.tableName +
                " (type,vendor,product,port,description,priority) " +
                "VALUES (@type, @vendor, @product, @port, @description, @priority)";


            using (SQLiteConnection conn = new SQLiteConnection(connectionString))
            {
                conn.Open();

                using SQLiteCommand cmd = new SQLiteCommand(command, conn);

                cmd.Parameters.AddWithValue("@type", model.type);
                cmd.Parameters.AddWithValue("@vendor", model.vendor);
                cmd.Parameters.AddWithValue("@product", model.product);
                cmd.Parameters.AddWithValue("@port", model.port);
                cmd.Parameters.AddWithValue("@description", model.description);
                cmd.Parameters.AddWithValue("@priority", model.priority);

                cmd.Prepare();

                cmd.ExecuteNonQuery();

                conn.Close();
            }
        }

        public List<DevicesModel> GetList()
        {
            var models = new List<DevicesModel>();

            // The column order here fixes the ordinal indexes the reader uses below.
            var sql = "SELECT tid,type,vendor,product,port,description,priority FROM " + this.tableName + " ORDER BY tid";

            using (SQLiteConnection conn = new SQLiteConnection(connectionString))
            {
                conn.Open();

                using SQLiteCommand cmd = new SQLiteCommand(sql, conn);

                using (SQLiteDataReader? reader = cmd.ExecuteReader())
                {
                    if (reader != null)
                    {
                        while (reader.Read())
                        {
                            var model = new DevicesModel();
                            // Each field is read by its position in the SELECT list; a NULL in any
                            // of these columns makes the typed getter throw, which ends the whole
                            // GetList call.
                            model.tid = reader.GetInt32(0);
                            model.type = reader.GetString(1);
                            model.vendor = reader.GetString(2);
                            model.product = reader.GetString(3);
                            model.port = reader.GetString(4);
                            model.description = reader.GetString(5);
                            model.priority = reader.GetInt32(6);
                            models.Add(model);
                        }
                    }

                    reader.Close();
                }
                conn.Close();
            }

            return models;
        }

        public void DeleteAll()
        {
            // There is no WHERE clause, so every row in the table is removed.
            var sql = "DELETE FROM " + this.tableName ;

            using (SQLiteConnection conn = new SQLiteConnection(connectionString))
            {
                conn.Open();

                using SQLiteCommand cmd = new SQLiteCommand(sql, conn);

                cmd.ExecuteNonQuery();

                conn.Close();
            }
        }
    }
}
