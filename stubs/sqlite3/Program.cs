// Stand-in for the SQLite command-line shell sqlite3.exe and the batch file sqlite3.bat that
// SecurityDataVerifier.RepairDB extracts from its resources (one program under both names; a
// Windows shell or command processor does not run here). It does the work through
// System.Data.SQLite:
//   sqlite3.exe "<db>" "<sql>"            runs the SQL (or ".dump"), printing rows as col|col
//   sqlite3.bat Dump "<db>" "<sql file>"    as `sqlite3 <db> .dump > <sql file>`
//   sqlite3.bat Create "<db>" "<sql file>"  as `sqlite3 <db> < <sql file>`
using System;
using System.Collections.Generic;
using System.Data.SQLite;
using System.IO;
using System.Runtime.InteropServices;
using System.Text;

static class Program
{
    [DllImport("e_sqlite3", CallingConvention = CallingConvention.Cdecl)]
    static extern int sqlite3_complete(byte[] sql);

    static int Main(string[] args)
    {
        bool batch = args.Length == 3 && (args[0] == "Dump" || args[0] == "Create");
        using (SQLiteConnection db = new SQLiteConnection("Data Source=" + args[batch ? 1 : 0] + ";Flags=GetAllAsText"))
        {
            try
            {
                db.Open();
                if (batch && args[0] == "Create")
                    return Create(db, args[2]);
                if (batch)
                    using (StreamWriter dumpFile = new StreamWriter(args[2]))
                        Dump(db, dumpFile);
                else if (args[1] == ".dump")
                    Dump(db, Console.Out);
                else
                    Run(db, args[1]);
            }
            catch (SQLiteException ex)
            {
                // As the shell does for SQL given on its command line: the message, and the
                // SQLite result code (e.g. 11 for a malformed database) as the exit code.
                Console.Error.WriteLine("Error: " + Message(ex));
                return (int)ex.ResultCode & 0xff;
            }
        }
        return 0;
    }

    /// <summary>Runs the SQL and prints each row in the shell's list mode.</summary>
    static void Run(SQLiteConnection db, string sql)
    {
        using (SQLiteCommand cmd = new SQLiteCommand(sql, db))
        using (SQLiteDataReader reader = cmd.ExecuteReader())
            do
                while (reader.Read())
                {
                    string[] row = new string[reader.FieldCount];
                    for (int i = 0; i < row.Length; i++)
                        row[i] = Convert.ToString(reader.GetValue(i));
                    Console.WriteLine(string.Join("|", row));
                }
            while (reader.NextResult());
    }

    /// <summary>
    /// Writes the database as SQL the way the shell's .dump does. Where a table's rows cannot be
    /// read, it marks the corruption, reads what it can from the other end (rowid descending) and
    /// ends in "ROLLBACK; -- due to errors" instead of "COMMIT;".
    /// </summary>
    static void Dump(SQLiteConnection db, TextWriter output)
    {
        int nErr = 0;
        output.WriteLine("PRAGMA foreign_keys=OFF;");
        output.WriteLine("BEGIN TRANSACTION;");
        List<string[]> tables = new List<string[]>();
        nErr += Query(db, "SELECT name, sql FROM sqlite_master WHERE sql NOT NULL AND type=='table' ORDER BY name=='sqlite_sequence'",
            r => tables.Add(new[] { r.GetString(0), r.GetString(1) }), output);
        foreach (string[] table in tables)
        {
            if (table[0] == "sqlite_sequence")
                output.WriteLine("DELETE FROM sqlite_sequence;");
            else if (table[0].StartsWith("sqlite_"))
                continue;
            else
                output.WriteLine(table[1] + ";");

            List<string> columns = new List<string>();
            Query(db, "PRAGMA table_info(" + Quote(table[0]) + ")", r => columns.Add("quote(" + Quote(r.GetString(1)) + ")"), output);
            string select = "SELECT 'INSERT INTO " + Quote(table[0]).Replace("'", "''") + " VALUES(' || " +
                string.Join(" || ',' || ", columns) + " || ')' FROM " + Quote(table[0]);
            if (Query(db, select, r => output.WriteLine(r.GetString(0) + ";"), output) > 0)
            {
                output.WriteLine("/****** CORRUPTION ERROR *******/");
                Query(db, select + " ORDER BY rowid DESC", r => output.WriteLine(r.GetString(0) + ";"), output);
                nErr++;
            }
        }
        nErr += Query(db, "SELECT sql FROM sqlite_master WHERE sql NOT NULL AND type IN ('index','trigger','view')",
            r => output.WriteLine(r.GetString(0) + ";"), output);
        output.WriteLine(nErr > 0 ? "ROLLBACK; -- due to errors" : "COMMIT;");
    }

    /// <summary>Calls onRow for each row until the end or an error; 1 after an error (written as a comment), else 0.</summary>
    static int Query(SQLiteConnection db, string sql, Action<SQLiteDataReader> onRow, TextWriter output)
    {
        try
        {
            using (SQLiteCommand cmd = new SQLiteCommand(sql, db))
            using (SQLiteDataReader reader = cmd.ExecuteReader())
                while (reader.Read())
                    onRow(reader);
            return 0;
        }
        catch (SQLiteException ex)
        {
            output.WriteLine("/**** ERROR: (" + (int)ex.ResultCode + ") " + Message(ex) + " *****/");
            return 1;
        }
    }

    /// <summary>The engine's own message, the last line of the exception's text.</summary>
    static string Message(SQLiteException ex)
    {
        return ex.Message.Substring(ex.Message.LastIndexOf('\n') + 1);
    }

    static string Quote(string name)
    {
        return "\"" + name.Replace("\"", "\"\"") + "\"";
    }

    /// <summary>
    /// Reads the SQL file line by line and runs each complete statement, as the shell does with
    /// its input; a failing statement is reported and the rest still run.
    /// </summary>
    static int Create(SQLiteConnection db, string sqlFile)
    {
        int errors = 0, lineNo = 0, startLine = 1;
        StringBuilder sql = new StringBuilder();
        foreach (string line in File.ReadLines(sqlFile))
        {
            lineNo++;
            if (sql.Length == 0)
                startLine = lineNo;
            sql.AppendLine(line);
            if (sqlite3_complete(Encoding.UTF8.GetBytes(sql + "\0")) == 0)
                continue;
            try
            {
                using (SQLiteCommand cmd = new SQLiteCommand(sql.ToString(), db))
                    cmd.ExecuteNonQuery();
            }
            catch (SQLiteException ex)
            {
                Console.Error.WriteLine("Error: near line " + startLine + ": " + Message(ex));
                errors++;
            }
            sql.Clear();
        }
        return errors > 0 ? 1 : 0;
    }
}
