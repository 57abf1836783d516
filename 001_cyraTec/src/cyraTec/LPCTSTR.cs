using System;

namespace cyraTec
{
    /// <summary>
    /// This struct represents a pointer to a .NET-String, reflecting an
    /// Unmanaged Char*.
    /// </summary>
    partial struct LPCTSTR
    {
        public int mIdx;
        public string mStr;
        // Constructor (copy-constructor excluded)
        public LPCTSTR(string Source)
        {
            mStr = Source;
            mIdx = 0;
        }

        // Return character at the current position. Reading beyond the
        // end of the string returns '\0', like a terminated C-string.
        public Char DeRef
        {
            get { return (mIdx >= 0 && mIdx < mStr.Length) ? mStr[mIdx] : (char)0; }
        }

        // Return character (Ref+nIndex)-> 0 is allowed as index
        // This Get-accessor allows pointer-arithmetic (via Index)
        public Char this[Int32 nIndex]
        {
            get
            {
                int nPos = mIdx + nIndex;
                return (nPos >= 0 && nPos < mStr.Length) ? mStr[nPos] : (char)0;
            }
        }

        // Increment-Operator.
        public static LPCTSTR operator ++(LPCTSTR SrcPtr)
        {
            SrcPtr.mIdx++;
            return SrcPtr;
        }

        // Decrement-Operator.
        public static LPCTSTR operator --(LPCTSTR SrcPtr)
        {
            SrcPtr.mIdx--;
            return SrcPtr;
        }

        // Plus-operator: Returns New string with increased index.
        public static LPCTSTR operator +(LPCTSTR SrcPtr, int nAdd)
        {
            LPCTSTR Tmp=SrcPtr;
            Tmp.mIdx+=nAdd;
            return Tmp;
        }
        
        // Minus-Operator: returns new string with decreased index.
        public static LPCTSTR operator -(LPCTSTR SrcPtr, int nAdd)
        {
            LPCTSTR Tmp = SrcPtr;
            Tmp.mIdx -= nAdd;
            return Tmp;
        }

        // Pointers are equal if they point to the same position of the same string.
        public static bool operator ==(LPCTSTR Left, LPCTSTR Right)
        {
            return ReferenceEquals(Left.mStr, Right.mStr) && Left.mIdx == Right.mIdx;
        }

        public static bool operator !=(LPCTSTR Left, LPCTSTR Right)
        {
            return !(Left == Right);
        }

        public override bool Equals(object obj)
        {
            return obj is LPCTSTR && this == (LPCTSTR)obj;
        }

        public override int GetHashCode()
        {
            return mIdx;
        }

    }

}
