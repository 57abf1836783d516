using System;

namespace cyraTec
{
    /// <summary>
    /// Symbolises a .NET-String-Pointer, which could also be seen
    /// as an unmanaged Char* pointer. It offers means to change the
    /// pointer position.
    /// </summary>
    partial struct LPTSTR
    {
        // Current position inside the buffer.
        public int mIdx;

        // Character buffer that holds the content
        public char[] mStr;

        // Constructor
        public LPTSTR(char[] Source)
        {
            mStr=Source;
            mIdx=0;
        }

        // Dereference the pointer -> Null is allowed.
        // Any exception should not normally occur, as index control
        // is done by the sending code.
        public Char DeRef
        {
            get 
            {
                if(mIdx>=mStr.GetLength(0))
                    LogErr("Caught pointer overflow in .NET");
                else
                    return mStr[mIdx];
                return (char)0;
            }
            set 
            {
                if(mIdx>=mStr.GetLength(0))
                    LogErr("Caught pointer overflow in .NET");
                else
                    mStr[mIdx]=value;
            }
        }

        // Return character, mIdx remains unchanged (although this is not const).
        public Char this[Int32 nIndex]
        {
            get 
            {
                if(mIdx+nIndex>=mStr.GetLength(0))
                    LogErr("Caught pointer overflow in .NET");
                else
                    return mStr[mIdx+nIndex];
                return (char)0;
            }
            set 
            {
                if(mIdx+nIndex>=mStr.GetLength(0))
                    LogErr("Caught pointer overflow in .NET");
                else
                    mStr[mIdx+nIndex]=value;
            }
        }

        // increment-operator. Increments string-pointer by 1 (to the right)
        public static LPTSTR operator ++(LPTSTR SrcPtr)
        {
            SrcPtr.mIdx++;
            return SrcPtr;
        }

        // decrement-operator. Decrements string-pointer by 1 (to the left)
        public static LPTSTR operator --(LPTSTR SrcPtr)
        {
            SrcPtr.mIdx--;
            return SrcPtr;
        }

        // Advances pointer to the right. SrcPtr remains unchanged (call by value)
        public static LPTSTR operator +(LPTSTR SrcPtr,int nAdd)
        {
            LPTSTR DstPtr=SrcPtr;
            DstPtr.mIdx+=nAdd;
            return DstPtr;
        }

        // Advances pointer to the left. SrcPtr remains unchanged (call by value)
        public static LPTSTR operator -(LPTSTR SrcPtr, int nAdd)
        {
            LPTSTR DstPtr = SrcPtr;
            DstPtr.mIdx -= nAdd;
            return DstPtr;
        }

        // Pointers are equal if they point to the same position of the same buffer.
        public static bool operator ==(LPTSTR Left, LPTSTR Right)
        {
            return ReferenceEquals(Left.mStr, Right.mStr) && Left.mIdx == Right.mIdx;
        }

        public static bool operator !=(LPTSTR Left, LPTSTR Right)
        {
            return !(Left == Right);
        }

        // Position comparisons within the same buffer.
        public static bool operator >(LPTSTR Left, LPTSTR Right)
        {
            return Left.mIdx > Right.mIdx;
        }

        public static bool operator <(LPTSTR Left, LPTSTR Right)
        {
            return Left.mIdx < Right.mIdx;
        }

        public static bool operator >=(LPTSTR Left, LPTSTR Right)
        {
            return Left.mIdx >= Right.mIdx;
        }

        public static bool operator <=(LPTSTR Left, LPTSTR Right)
        {
            return Left.mIdx <= Right.mIdx;
        }

        public override bool Equals(object obj)
        {
            return obj is LPTSTR && this == (LPTSTR)obj;
        }

        public override int GetHashCode()
        {
            return mIdx;
        }

        public void Append(string s)
        {
            if(mIdx+s.Length>mStr.GetLength(0))
                LogErr("Trg-Overflow detected!");
            for(int i=0;i<s.Length;i++)
            {
                if(mIdx<0 || mIdx>=mStr.GetLength(0))
                    return;
                mStr[mIdx]=s[i];
                mIdx++;
            }
        }

    }
}
