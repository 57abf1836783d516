/*
 * Makes the two string-with-index structs behave like C string pointers. Each can be copied from
 * another instance, and comparing one with the integer 0 tests whether its string is null. LPCTSTR
 * instances can also be ordered by their index. LPTSTR adds a helper that writes messages to the
 * trace listeners.
 */
namespace cyraTec {
    // String structure w/ index
    internal partial struct LPCTSTR {
        public LPCTSTR(ref LPCTSTR Data) {
            mStr = Data.mStr; mIdx = Data.mIdx;
        }

        /// <summary>
        /// Only 0 acts as a null pointer here: the result depends on whether mStr is null, while
        /// any nonzero integer makes == false and != true even when mStr is null.
        /// </summary>
        public static bool operator==(LPCTSTR Str, int nInt) {
            if(nInt != 0) return false;
            else return null == Str.mStr;
        }
        public static bool operator!=(LPCTSTR Str, int nInt) {
            if(nInt != 0) return true;
            else return null != Str.mStr;
        }

        /// <summary>
        /// Ordering looks only at mIdx, never at mStr, so it is meaningful only for two positions
        /// in the same string.
        /// </summary>
        public static bool operator>(LPCTSTR Str1, LPCTSTR Str2) {
            return Str1.mIdx > Str2.mIdx;
        }
        public static bool operator<(LPCTSTR Str1, LPCTSTR Str2) {
            return Str1.mIdx < Str2.mIdx;
        }
        public static bool operator>=(LPCTSTR Str1, LPCTSTR Str2) {
            return Str1.mIdx >= Str2.mIdx;
        }
        public static bool operator<=(LPCTSTR Str1, LPCTSTR Str2) {
            return Str1.mIdx <= Str2.mIdx;
        }
    }

    // C String Structure
    internal partial struct LPTSTR {
        public LPTSTR(ref LPTSTR Data) {
            mStr = Data.mStr; mIdx = Data.mIdx;
        }

        public static bool operator==(LPTSTR Str, int nInt) {
            if(nInt != 0) return false;
            else return null == Str.mStr;
        }
        public static bool operator!=(LPTSTR Str, int nInt) {
            if(nInt != 0) return true;
            else return null != Str.mStr;
        }

        /// <summary>
        /// Sends the message to System.Diagnostics.Trace, so it appears only where a trace listener
        /// is attached.
        /// </summary>
        static void LogErr(string stMsg) {
            System.Diagnostics.Trace.WriteLine(stMsg);
        }
    }
}
