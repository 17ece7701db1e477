using System;

namespace CALTERIX
{
    /// <summary>
    /// Use this when you want to make a quick class that needs to support the ICloneable interface for you.
    /// </summary>
    /// <remarks>
    /// Clone() creates a new instance of the derived object type and then calls the protected Clone(original) on it,
    /// so that inheritors can copy whatever fields they need.  Under the assumption that the derived ctor initializes
    /// all fields properly or that this will need to be redefined in all cases where it doesn't, the functionality is sufficient.  
    /// </remarks>
    public class CustomClonableObject : ICloneable
    {    
        #region ICloneable Members

        public object Clone()
        {
            object obj = Activator.CreateInstance(GetType());
            ((CustomClonableObject)obj).Clone(this);

            return obj;
        }

        #endregion

        /// <summary>
        /// inheritors can implement this member to clone variables with generic sharing between object instances
        /// </summary>
        /// <param name="original"></param>
        protected virtual void Clone(object original)
        {
        }
    }
}
