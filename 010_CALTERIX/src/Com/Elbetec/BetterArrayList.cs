/*
 * Extends ArrayList with helpers that turn its elements into strings. One joins them with a
 * separator and has a fallback for an empty list. The other copies them into a string array. The
 * instance overloads pass the list itself to the static versions.
 */
using System.Collections;

namespace Com.Elbetec
{
    [System.Serializable]
    public class BetterArrayList : System.Collections.ArrayList
    {
        public BetterArrayList() : base()
        {
        }

        // Description: A better join for Array_Lists on ToString()
        public static string Join(string Separator, System.Collections.ArrayList Array_List, string Return_If_Empty = "")
        {
            string final = "";
            // Checking Count first avoids reading index -1 when the list is empty.
            if (Array_List.Count == 0)
            {
                final = Return_If_Empty;
            }
            else
            {
                // Stops one short of the end so separators fall only between items; [1,2,3] with
                // "," builds "1,2," and the next line adds "3".
                for (int i = 0; i <= Array_List.Count - 2; ++i)
                    final += Array_List[i].ToString() + Separator;
                final += Array_List[Array_List.Count - 1].ToString();
            }
            return final;
        }
        public string Join(string Separator, string Return_If_Empty)
        {
            return Join(Separator, this, Return_If_Empty);
        }
        public string Join(string Separator)
        {
            // An empty list returns "", the parameter's default.
            return Join(Separator, this);
        }

        // Description: Fills a string array with the contents of an ArrayList
        public static string[] ToStringArray(System.Collections.ArrayList Array_List)
        {
            var final_list = new string[Array_List.Count];

            for (int i = 0, loopTo = Array_List.Count - 1; i <= loopTo; ++i)
                final_list[i] = Array_List[i].ToString();

            return final_list;
        }
        public string[] ToStringArray()
        {
            return ToStringArray(this);
        }


    }
}
