/*
 * Static helpers that build a new typed array from an argument list, either copying each value as
 * is or converting each element to its string form; every call returns a new array, never the one
 * the caller passed in.
 */
using System;
using Microsoft.VisualBasic;
using System.Collections;
using System.Windows.Forms;


namespace Com.Elbetec
{
    class OldToArray
    {
        private Logger Log = new Logger();

        public static String[] String( params object[] Values)
        {
            // Only the exact case of one null element returns null; an empty call still gives an
            // empty array, and a null element among several throws NullReferenceException from
            // ToString below.
            if (Values.Length == 1 && Values[0] == null)
                // ADO NET inits Params when its null; this check prevents ToArray in TrimEach, etc. from getting tripped up
                return null;
            
            String[] StringsTmp = new String[(Values.Length - 1 + 1)];
            int tempvar = Values.Length - 1;
            for (int I = 0; I <= tempvar; I++)
                StringsTmp[I] = Values[I].ToString();
            return StringsTmp;
        }
        public static String[] String(ICollection List)
        {
            // The size comes from List.Count and the loop fills by position, so items keep their
            // enumeration order; a null item throws from ToString.
            String[] StringsTmp = new String[List.Count];
            int I = 0;
            foreach ( object X in List) {
                StringsTmp[I] = X.ToString();
                I += 1;
            }
            return StringsTmp;
        }

        public static Boolean[] Bool( params bool[] Values)
        {
            // Copying matters because params hands a caller's array through directly, so the
            // result can be changed without touching the caller's array.
            bool[] BoolTmp = new bool[(Values.Length - 1 + 1)];
            int tempvar = Values.Length - 1;
            for (int I = 0; I <= tempvar; I++)
                BoolTmp[I] = Values[I];
            return BoolTmp;
        }

        public static Int32[] Int( params int[] Values)
        {
            int[] IntTmp = new int[(Values.Length - 1 + 1)];
            int tempvar = Values.Length - 1;
            for (int I = 0; I <= tempvar; I++)
                IntTmp[I] = Values[I];
            return IntTmp;
        }

        public static Double[] Double( params double[] Values)
        {
            double[] DTmp = new double[(Values.Length - 1 + 1)];
            int tempvar = Values.Length - 1;
            for (int I = 0; I <= tempvar; I++)
                DTmp[I] = Values[I];
            return DTmp;
        }

        public static Object[] Object ( params object[] Values)
        {
            // was used for hashtables, which needed Arguement agurements
            object[] ObjTmp =new object[(Values.Length - 1 + 1)];
            int tempvar = Values.Length - 1;
            for (int I = 0; I <= tempvar; I++)
                ObjTmp[I] = Values[I];
            return ObjTmp;
        }
    }

}
