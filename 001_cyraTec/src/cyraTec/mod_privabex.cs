namespace cyraTec {
    // String structure w/ index
    internal struct LPCTSTR {
        public string mStr;
        public int mIdx;

        public LPCTSTR(string Str) {
            mStr = Str; mIdx = 0;
        }
        public LPCTSTR(ref LPCTSTR Data) {
            mStr = Data.mStr; mIdx = Data.mIdx;
        }

        public char this[int nIdx] {
            get {
                if((mIdx + nIdx) >= mStr.Length) return '\0';
                return mStr[mIdx + nIdx];
            }
        }

        public char DeRef {
            get {
                if(mIdx >= mStr.Length) return '\0';
                return mStr[mIdx];
            }
        }

        public static LPCTSTR operator+(LPCTSTR Str, int Idx) {
            Str.mIdx += Idx; return Str;
        }
        public static LPCTSTR operator-(LPCTSTR Str, int Idx) {
            Str.mIdx -= Idx; return Str;
        }
        public static LPCTSTR operator++(LPCTSTR Str) {
            Str.mIdx += 1; return Str;
        }
        public static LPCTSTR operator--(LPCTSTR Str) {
            Str.mIdx -= 1; return Str;
        }

        public static bool operator==(LPCTSTR Str1, LPCTSTR Str2) {
            return Str1.mIdx == Str2.mIdx && Str1.mStr == Str2.mStr;
        }
        public static bool operator!=(LPCTSTR Str1, LPCTSTR Str2) {
            return Str1.mIdx != Str2.mIdx || Str1.mStr != Str2.mStr;
        }

        public static bool operator==(LPCTSTR Str, int nInt) {
            if(nInt != 0) return false;
            else return null == Str.mStr;
        }
        public static bool operator!=(LPCTSTR Str, int nInt) {
            if(nInt != 0) return true;
            else return null != Str.mStr;
        }

        public override bool Equals(object obj) {
            return this == (LPCTSTR)obj;
        }
        public override int GetHashCode() {
            return this.mStr.GetHashCode();
        }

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
    internal struct LPTSTR {
        public char[] mData;
        public int mIdx;

        public LPTSTR(char[] Data) {
            mData = Data; mIdx = 0;
        }
        public LPTSTR(ref LPTSTR Data) {
            mData = Data.mData; mIdx = Data.mIdx;
        }

        public char this[int nIdx] {
            get {
                if((mIdx + nIdx) >= mData.GetLength(0)) return '\0';
                return mData[mIdx + nIdx];
            }
            set {
                mData[mIdx + nIdx] = value;
            }
        }
        public char DeRef {
            get {
                if(mIdx >= mData.GetLength(0)) return '\0';
                return mData[mIdx];
            }
            set {
                mData[mIdx] = value;
            }
        }

        public void Append(string stData) {
            for(int i = 0; i < stData.Length; i++) mData[mIdx++] = stData[i];
        }

        public static LPTSTR operator+(LPTSTR Str, int Idx) {
            Str.mIdx += Idx; return Str;
        }
        public static LPTSTR operator-(LPTSTR Str, int Idx) {
            Str.mIdx -= Idx; return Str;
        }
        public static LPTSTR operator++(LPTSTR Str) {
            Str.mIdx += 1; return Str;
        }
        public static LPTSTR operator--(LPTSTR Str) {
            Str.mIdx -= 1; return Str;
        }

        public static bool operator==(LPTSTR Str1, LPTSTR Str2) {
            return Str1.mIdx == Str2.mIdx && Str1.mData == Str2.mData;
        }
        public static bool operator!=(LPTSTR Str1, LPTSTR Str2) {
            return Str1.mIdx != Str2.mIdx || Str1.mData != Str2.mData;
        }

        public static bool operator==(LPTSTR Str, int nInt) {
            if(nInt != 0) return false;
            else return null == Str.mData;
        }
        public static bool operator!=(LPTSTR Str, int nInt) {
            if(nInt != 0) return true;
            else return null != Str.mData;
        }

        public override bool Equals(object obj) {
            return this == (LPTSTR)obj;
        }
        public override int GetHashCode() {
            return this.mData.GetHashCode();
        }

        public static bool operator>(LPTSTR Str1, LPTSTR Str2) {
            return Str1.mIdx > Str2.mIdx;
        }
        public static bool operator<(LPTSTR Str1, LPTSTR Str2) {
            return Str1.mIdx < Str2.mIdx;
        }
        public static bool operator>=(LPTSTR Str1, LPTSTR Str2) {
            return Str1.mIdx >= Str2.mIdx;
        }
        public static bool operator<=(LPTSTR Str1, LPTSTR Str2) {
            return Str1.mIdx <= Str2.mIdx;
        }
    }
}
