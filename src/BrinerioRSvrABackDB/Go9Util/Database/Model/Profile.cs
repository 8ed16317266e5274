namespace Go9Util.Database.Model
{
    /// <summary>
    /// One entry of the personal dictionary (a row of table Profile in Profile.db).
    /// </summary>
    public class Profile
    {
        /// <summary>
        /// Phonetic (BPMF) key, syllables joined by '-'.
        /// </summary>
        public string keystrokes { get; set; }
        /// <summary>
        /// The word.
        /// </summary>
        public string pattern { get; set; }
        /// <summary>
        /// The Brinerio key of the entry; NULL in the table when it has none.
        /// </summary>
        public string BrinerioKey { get; set; }
        public long timestamp { get; set; }
    }
}
