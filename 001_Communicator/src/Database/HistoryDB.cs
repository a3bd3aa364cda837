/*
 * Records finished requests in the "history" SQLite table, reads them back newest first and
 * deletes old entries. Each insert is also logged through Serilog and then written with named
 * parameters. Reads map every row into a HistoryModel ordered by date_done descending. Purging
 * removes rows whose date_done sorts before a given string. Dates are stored and compared as text,
 * so both the ordering and the purge depend on the string format that callers write. Each method
 * opens and closes its own connection.
 */
using Communicator.Helper;
using Communicator.Models;
using Serilog;
using System.Data.SQLite;

namespace Communicator.Database
{
    public class HistoryDB : SQLiteAdapter
    {

        public HistoryDB()
        {
            this.tableName = "history";
        }

        public void AddHistory(HistoryModel model)
        {
            // The model's ToString output is logged before the insert, so the entry appears in the
            // log even if the insert then fails.
            Log.Information(model.ToString());

            // tid is not listed, so the table supplies it; the request_tid column receives
            // model.requestID, which links the entry to the request it came from.
            var command =
                "INSERT INTO " + this.tableName +
                " (date_request, date_start, date_done, action, request, result, request_tid) " +
                "VALUES (@date_request, @date_start, @date_done, @action, @request, @result, @request_tid)";


            using (SQLiteConnection conn = new SQLiteConnection(connectionString))
            {
                conn.Open();

                using SQLiteCommand cmd = new SQLiteCommand(command, conn);

                cmd.Parameters.AddWithValue("@date_request", model.dateRequest);
                cmd.Parameters.AddWithValue("@date_start", model.dateStart);
                cmd.Parameters.AddWithValue("@date_done", model.dateDone);
                cmd.Parameters.AddWithValue("@action", model.action);
                cmd.Parameters.AddWithValue("@request", model.request);
                cmd.Parameters.AddWithValue("@result", model.result);
                cmd.Parameters.AddWithValue("@request_tid", model.requestID);

                cmd.Prepare();

                cmd.ExecuteNonQuery();

                conn.Close();
            }
        }

        public List<HistoryModel> GetList()
        {
            var models = new List<HistoryModel>();

            // date_done is text, so DESC sorts by string comparison; this matches time order only
            // when every value uses the same fixed-width format.
            var sql = "SELECT tid,date_request,date_start,date_done,action,request,result,request_tid FROM " + this.tableName + " ORDER BY date_done DESC";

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
                            // Fields are read by their position in the SELECT list; GetString or
                            // GetInt32 throws if the column holds NULL.
                            var model = new HistoryModel
                            {
                                tid = reader.GetInt32(0),
                                dateRequest = reader.GetString(1),
                                dateStart = reader.GetString(2),
                                dateDone = reader.GetString(3),
                                action = reader.GetString(4),
                                request = reader.GetString(5),
                                result = reader.GetString(6),
                                requestID = reader.GetInt32(7),
                            };
                            models.Add(model);
                        }

                        reader.Close();
                    }
                }
                conn.Close();
            }

            return models;
        }

        /// <summary>
        /// date is compared as a string with a strict less-than, so it must use the same format as
        /// date_done; rows whose date_done equals date are kept.
        /// </summary>
        public void Purge(string date)
        {
            var command =
                "DELETE FROM " + this.tableName +
                " WHERE date_done < @date";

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
