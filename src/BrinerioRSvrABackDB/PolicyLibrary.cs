namespace BrinerioRSvrABackDB
{
    /// <summary>
    /// 呼叫此 Library 可得到相關的功能相關的規範類別
    /// </summary>
    public class PolicyLibrary
    {
        /// <summary>
        /// Created on the first instance() call and always a GoingBrinerioPolicy. There is no lock,
        /// so simultaneous first calls may each create one.
        /// </summary>
        private static VersionPolicy m_CurrentPolicy = null;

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
