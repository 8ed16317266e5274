/*
 * Stores an INI file path passed to the constructor and writes it to trace output.
 */
#define TRACE
using System.Diagnostics;
internal class IniFileController
{
    // Fields
    public string path;

    // Methods
    public IniFileController(string INIPath)
    {
        this.path = INIPath;
        Trace.Write("IniFileController [IniFileController] : File Path : " + INIPath);
    }
 
}
