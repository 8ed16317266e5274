/*
 * Keeps one shared VersionPolicy: the first call to instance() builds a GoingBrinerioPolicy and
 * stores it, and later calls return that stored object.
 */
using Microsoft.Win32;
using BrinerioRSvrABackDB;

namespace Go9ManualAddIme
{
    public class PolicyLibrary
    {
        private static VersionPolicy m_CurrentPolicy;

        private static void createInstance()
        {
            m_CurrentPolicy = new GoingBrinerioPolicy();
        }

        public static VersionPolicy instance()
        {
            if (m_CurrentPolicy == null)
            {
                createInstance();
            }

            return m_CurrentPolicy;
        }
    }
}
