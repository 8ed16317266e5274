/*
 * Callback signatures for passing a text, a message box request, and a boolean result.
 */
using System.Windows.Forms;
using System.Data.SqlClient;
using System.Data.SQLite;

namespace ObriVex
{
    public delegate void SetText(string message);
    public delegate void Message(string message, MessageBoxButtons btn, MessageBoxIcon icon);
    public delegate void TimerProcessResult(bool result);
}
