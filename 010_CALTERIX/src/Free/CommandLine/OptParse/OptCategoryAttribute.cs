/*
 * Reuses CategoryAttribute to tag members with a category name.
 */
using System.ComponentModel;

namespace Free.CommandLine.OptParse
{
    public class OptCategoryAttribute : CategoryAttribute
    {
        public OptCategoryAttribute(string category) : base(category)
        {
        }
    }
}
