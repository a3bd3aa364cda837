using Communicator.Helper;
using Communicator.Models;
using System.Data.SQLite;

namespace Communicator.Database
{
    /// <summary>
    /// The queue of requests that wait for a module or are being worked on.
    /// </summary>
    public class RequestDB : SQLiteAdapter
    {
        private const string COLUMNS = "tid,date_request,date_start,action,state,request,htmloutput";

        public RequestDB()
        {
            this.tableName = "request";
        }

        /// <summary>
        /// Stores the request and returns its new tid.
        /// </summary>
        public int Add(RequestModel model)
        {
            var command =
                "INSERT INTO " + this.tableName +
                " (date_request, date_start, action, state, request, htmloutput) " +
                "VALUES (@date_request, @date_start, @action, @state, @request, @htmloutput); SELECT last_insert_rowid()";

            using (SQLiteConnection conn = new SQLiteConnection(connectionString))
            {
                conn.Open();

                using SQLiteCommand cmd = new SQLiteCommand(command, conn);
                cmd.Parameters.AddWithValue("@date_request", model.dateRequest);
                cmd.Parameters.AddWithValue("@date_start", model.dateStart);
                cmd.Parameters.AddWithValue("@action", model.action);
                cmd.Parameters.AddWithValue("@state", model.state);
                cmd.Parameters.AddWithValue("@request", model.request);
                cmd.Parameters.AddWithValue("@htmloutput", model.htmloutput);
                model.tid = Convert.ToInt32(cmd.ExecuteScalar());

                conn.Close();
            }
            return model.tid;
        }

        /// <summary>
        /// Returns null for an unknown id.
        /// </summary>
        public RequestModel? Get(int requestId)
        {
            return ReadFirst("SELECT " + COLUMNS + " FROM " + this.tableName + " WHERE tid=@value", requestId);
        }

        public void Delete(int requestId)
        {
            Execute("DELETE FROM " + this.tableName + " WHERE tid=@tid", ("@tid", requestId));
        }

        /// <summary>
        /// Hands out the oldest open request and marks it as working with its start date, so it is
        /// handed out once.
        /// </summary>
        public RequestModel? GetFirstOpenRequest()
        {
            var request = ReadFirst("SELECT " + COLUMNS + " FROM " + this.tableName + " WHERE state=@value ORDER BY tid LIMIT 1", RequestModel.ACTION_STATE_OPEN);
            if (request != null)
            {
                request.state = RequestModel.ACTION_STATE_WORK;
                request.dateStart = DateTimeHelper.GetDateTimeString();
                Execute("UPDATE " + this.tableName + " SET state=@state, date_start=@date WHERE tid=@tid",
                    ("@state", request.state), ("@date", request.dateStart), ("@tid", request.tid));
            }
            return request;
        }

        /// <summary>
        /// The oldest request that a module is working on, or null.
        /// </summary>
        public RequestModel? GetFirstWorkingRequest()
        {
            return ReadFirst("SELECT " + COLUMNS + " FROM " + this.tableName + " WHERE state=@value ORDER BY tid LIMIT 1", RequestModel.ACTION_STATE_WORK);
        }

        private void Execute(string command, params (string name, object value)[] parameters)
        {
            using (SQLiteConnection conn = new SQLiteConnection(connectionString))
            {
                conn.Open();

                using SQLiteCommand cmd = new SQLiteCommand(command, conn);
                foreach (var parameter in parameters)
                {
                    cmd.Parameters.AddWithValue(parameter.name, parameter.value);
                }
                cmd.ExecuteNonQuery();

                conn.Close();
            }
        }

        private RequestModel? ReadFirst(string sql, object value)
        {
            RequestModel? model = null;

            using (SQLiteConnection conn = new SQLiteConnection(connectionString))
            {
                conn.Open();

                using SQLiteCommand cmd = new SQLiteCommand(sql, conn);
                cmd.Parameters.AddWithValue("@value", value);

                using (SQLiteDataReader reader = cmd.ExecuteReader())
                {
                    if (reader.Read())
                    {
                        model = new RequestModel(reader.GetString(1), reader.GetString(2), reader.GetString(3), reader.GetString(4), reader.GetString(5), reader.GetString(6));
                        model.tid = reader.GetInt32(0);
                    }
                }
                conn.Close();
            }

            return model;
        }
    }
}
