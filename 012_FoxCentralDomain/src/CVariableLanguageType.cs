/*
 * Selects a language for variables; System is -1 and Slovak is 9, and the unnumbered members
 * continue upward, so Invariant is 10 and Chinese is 14.
 */
namespace FoxCentral.Domain
{
    public enum CVariableLanguageType
    {
        System = -1,
        Unknown = 0,
        Auto = 1,
        English = 2,
        Spanish = 3,
        French = 4,
        German = 5,
        Danish = 6,
        Italian = 7,
        EnglishUK = 8,
        Slovak = 9,
        Invariant,
        Turkish,
        TurkeyTurkish,
        Japanese,
        Chinese,
        /// <summary>
        /// Default is -1, while default(CVariableLanguageType) is Unknown.
        /// </summary>
        Default = System,
    }
}
