/*
 * Keeps font key to file name pairs in the "fonts" SQLite table and keeps them in step with a
 * FontModel. Loading reads every row with a non-empty file name into a new FontModel. Syncing
 * walks the model's fonts and looks up each key with GetFontName. It then inserts keys that are
 * missing and updates keys whose stored file name differs. Each call opens and closes its own
 * connection, so a sync costs one lookup plus at most one write per key. Keys that are in the
 * table but not in the model are left untouched.
 */
using Communicator.Models;
using System.Data.SQLite;

namespace Communicator.Database
{
    public class FontDB : SQLiteAdapter
    {

        public FontDB()
        {
            this.tableName = "fonts";
        }

        public FontModel GetFonts()
        {
            var result = new FontModel();
            // Rows whose fileName is empty are skipped, so a key stored with an empty name does
            // not show up in the returned model.
            var sql = "SELECT fontKey,fileName FROM " + this.tableName + " WHERE fileName != ''";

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
                            result.Add(reader.GetString(0), reader.GetString(1));
                        }

                        reader.Close();
                    }
                }
                conn.Close();
            }
            return result;
        }

        /// <summary>
        /// Returns the stored file name for a key, or null when no row matches, because
        /// ExecuteScalar yields null for an empty result set.
        /// </summary>
        private string GetFontName(string key)
        {
            string? result = null;
            var command = "SELECT fileName FROM " + this.tableName + " WHERE fontKey=@fontKey";

            using (SQLiteConnection conn = new SQLiteConnection(connectionString))
            {
                conn.Open();

                using SQLiteCommand cmd = new SQLiteCommand(command, conn);

                cmd.Parameters.AddWithValue("@fontKey", key);

                result = (string?)cmd.ExecuteScalar();
                conn.Close();
            }

            return result;
        }

        public void UpdateFontModel(FontModel fontModel)
        {
            // Only keys present in the model are visited; deleting a font from the model never
            // removes its row from the table.
            foreach (KeyValuePair<string, string> pair in fontModel.fonts)
            {
                var key = pair.Key;
                // The file name comes from fontModel.GetFileName rather than from pair.Value.
                var fileName = fontModel.GetFileName(pair.Key);

                var dbFileName = GetFontName(key);

                // A null lookup means no row exists, so the pair is inserted; a different stored
                // name triggers an update; an equal name needs no write. For example, if the model
                // maps key "a" to "x.ttf" and the table has "a" mapped to "y.ttf", Update runs; if
                // the table already has "x.ttf", nothing is written.
                if (dbFileName == null)
                {
                    // add
                    this.Add(key, fileName);
                }
                else if (dbFileName != fileName)
                {
                    // update
                    this.Update(key, fileName);
                }
            }
        }

        /// <summary>
        /// Inserts without checking for an existing key; UpdateFontModel only calls it after
        /// GetFontName has returned null.
        /// </summary>
        public void Add(string fontKey, string fontName)
        {
            var command = "INSERT INTO " + this.tableName +
                " (fontKey, fileName) VALUES (@fontKey, @fontName)";

            using (SQLiteConnection conn = new SQLiteConnection(connectionString))
            {
                conn.Open();

                using SQLiteCommand cmd = new SQLiteCommand(conn);
                cmd.CommandText = command;
                cmd.Parameters.AddWithValue("@fontKey", fontKey);
                cmd.Parameters.AddWithValue("@fontName", fontName);

                cmd.ExecuteNonQuery();

                conn.Close();
            }
        }

        /// <summary>
        /// Changes every row with this fontKey; if the key is absent, the statement affects no rows
        /// and nothing happens.
        /// </summary>
        public void Update(string fontKey, string fileName)
        {
            var command =
                "UPDATE " + this.tableName +
                " SET fileName=@fileName WHERE fontKey=@fontKey";

            using (SQLiteConnection conn = new SQLiteConnection(connectionString))
            {
                conn.Open();

                using SQLiteCommand cmd = new SQLiteCommand(conn);
                cmd.CommandText = command;
                cmd.Parameters.AddWithValue("@fontKey", fontKey);
                cmd.Parameters.AddWithValue("@fileName", fileName);

                cmd.ExecuteNonQuery();

                conn.Close();
            }
        }
    }
}
