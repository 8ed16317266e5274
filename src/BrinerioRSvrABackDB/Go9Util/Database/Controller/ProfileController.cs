using System;
using System.Collections.Generic;
using System.Data.SQLite;
using System.IO;
using Go9Util.Database.Model;

namespace Go9Util.Database.Controller
{
    /// <summary>
    /// Access to the personal dictionary: table Profile in Profile.db of the folder set by
    /// SetFolderPath. Temporary vocabulary entries are rows of the same table with isTemporary = 1.
    /// </summary>
    public class ProfileController : IDisposable
    {
        private const string CREATE_TABLE_SQL = "CREATE TABLE IF NOT EXISTS Profile (keystrokes TEXT NOT NULL, pattern TEXT NOT NULL, " +
            "BrinerioKey TEXT, timestamp INTEGER NOT NULL DEFAULT 0, isTemporary INTEGER NOT NULL DEFAULT 0)";

        private SQLiteConnection m_connection;

        /// <summary>
        /// Opens Profile.db in the folder (the table is made if the file has none).
        /// </summary>
        public void SetFolderPath(string folderPath)
        {
            m_connection = new SQLiteConnection("Data Source=" + Path.Combine(folderPath, "Profile.db"));
            m_connection.Open();
            using (SQLiteCommand cmd = CreateCommand(CREATE_TABLE_SQL, null))
                cmd.ExecuteNonQuery();
        }

        /// <summary>
        /// Starts a transaction on the connection; every later call joins it until Commit or Rollback.
        /// </summary>
        public SQLiteTransaction BeginTransaction()
        {
            return m_connection.BeginTransaction();
        }

        public List<Profile> Select()
        {
            return Select(0);
        }

        public List<Profile> SelectTemporaryVoc()
        {
            return Select(1);
        }

        /// <summary>
        /// Number of entries with the same keystrokes, Brinerio key and word. '=' never matches
        /// NULL, so an entry without a Brinerio key counts 0.
        /// </summary>
        public int GetCountByByBPMFNBrinerioNPattern(Profile profile)
        {
            using (SQLiteCommand cmd = CreateCommand("SELECT COUNT(*) FROM Profile WHERE keystrokes = @keystrokes AND BrinerioKey = @BrinerioKey AND pattern = @pattern", profile))
                return Convert.ToInt32(cmd.ExecuteScalar());
        }

        /// <summary>
        /// Deletes the entries with the same keystrokes, Brinerio key (NULL included) and word;
        /// temporary vocabulary entries only when includeTemporaryVoc is set.
        /// </summary>
        /// <returns>false when the delete failed</returns>
        public bool Delete(Profile profile, bool includeTemporaryVoc)
        {
            using (SQLiteCommand cmd = CreateCommand("DELETE FROM Profile WHERE keystrokes = @keystrokes AND BrinerioKey IS @BrinerioKey AND pattern = @pattern " +
                "AND (@includeTemporaryVoc OR isTemporary = 0)", profile))
            {
                cmd.Parameters.AddWithValue("@includeTemporaryVoc", includeTemporaryVoc);
                try
                {
                    cmd.ExecuteNonQuery();
                    return true;
                }
                catch (SQLiteException)
                {
                    return false;
                }
            }
        }

        /// <summary>
        /// Makes the lookup index on keystrokes and word.
        /// </summary>
        /// <returns>false when it could not be made</returns>
        public bool CreateProfileIndex()
        {
            try
            {
                using (SQLiteCommand cmd = CreateCommand("CREATE INDEX IF NOT EXISTS ProfileIndex ON Profile (keystrokes, pattern)", null))
                    cmd.ExecuteNonQuery();
                return true;
            }
            catch (SQLiteException)
            {
                return false;
            }
        }

        public void Dispose()
        {
            if (m_connection != null)
                m_connection.Dispose();
        }

        private List<Profile> Select(int isTemporary)
        {
            List<Profile> result = new List<Profile>();
            using (SQLiteCommand cmd = CreateCommand("SELECT keystrokes, pattern, BrinerioKey, timestamp FROM Profile WHERE isTemporary = @isTemporary", null))
            {
                cmd.Parameters.AddWithValue("@isTemporary", isTemporary);
                using (SQLiteDataReader reader = cmd.ExecuteReader())
                    while (reader.Read())
                        result.Add(new Profile
                        {
                            keystrokes = reader.GetString(0),
                            pattern = reader.GetString(1),
                            BrinerioKey = reader.IsDBNull(2) ? null : reader.GetString(2),
                            timestamp = reader.GetInt64(3)
                        });
            }
            return result;
        }

        /// <summary>
        /// A command on the connection, with the profile's keystrokes, Brinerio key and word as
        /// parameters when one is given.
        /// </summary>
        private SQLiteCommand CreateCommand(string sql, Profile profile)
        {
            SQLiteCommand cmd = new SQLiteCommand(sql, m_connection);
            if (profile != null)
            {
                cmd.Parameters.AddWithValue("@keystrokes", profile.keystrokes);
                cmd.Parameters.AddWithValue("@BrinerioKey", (object)profile.BrinerioKey ?? DBNull.Value);
                cmd.Parameters.AddWithValue("@pattern", profile.pattern);
            }
            return cmd;
        }
    }
}
