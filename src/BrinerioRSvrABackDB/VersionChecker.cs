/*
 * Defines the product edition. VersionPolicy exposes an edition value and a display title, and
 * each of the two subclasses returns fixed constants for one edition. The title is used as the
 * prefix of window captions and log headers.
 */
namespace BrinerioRSvrABackDB
{
    /// <summary>
    /// 顯示哪一個版本的類別
    /// </summary>
    public abstract class VersionPolicy
    {
        /// <summary>
        /// Identifies which edition a policy stands for; each subclass returns exactly one member.
        /// </summary>
        public enum PolicyVersion
        {
            /// <summary>
            /// 司法院追音輸入法
            /// </summary>
            JudicialBrinerio,
            /// <summary>
            /// 自然輸入法追音輸入法
            /// </summary>
            GoingBrinerio
        }

        /// <summary>
        /// 取得這一個版本的類別
        /// </summary>
        public abstract PolicyVersion getVersion { get; }
        /// <summary>
        /// Human-readable edition name; the main form appends its own suffix to it.
        /// </summary>
        public abstract string getVersionTitle { get; }
    }

    /// <summary>
    /// 司法院智慧輸入法Ⅲ、 追音版
    /// </summary>
    class JudicialBrinerioPolicy : VersionPolicy
    {
        #region Override 區
        public override PolicyVersion getVersion
        {
            get 
            {
                return PolicyVersion.JudicialBrinerio;
            }
        }

        public override string getVersionTitle
        {
            get
            {
                return "司法院智慧型輸入法Ⅲ";
            }
        }
        #endregion
    }

    /// <summary>
    /// 自然輸入法、 追音版
    /// </summary>
    class GoingBrinerioPolicy : VersionPolicy
    {
        #region Override 區
        public override PolicyVersion getVersion
        {
            get
            {
                return PolicyVersion.GoingBrinerio;
            }
        }

        public override string getVersionTitle
        {
            get
            {
                return "自然輸入法追音版";
            }
        }
        #endregion
    }
}
