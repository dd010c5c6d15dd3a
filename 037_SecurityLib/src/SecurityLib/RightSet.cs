/*
 * Base for claim containers that each serve one security right, holding that right and a logger
 * named after it; AssertRight lets subclasses reject a different right.
 */
using System;

namespace SecurityLib
{
    internal abstract class RightSet
    {
        public SecurityRight Right
        {
            get { return m_right; }
        }

        protected RightSet( SecurityRight right )
        {
            m_logger = new Seer.BaseLibCS.Logger( this, right.ToString(), Seer.BaseLibCS.FunctionalArea.DataAccess );
            m_right = right;
        }

        /// <summary>
        /// The cast to Object makes this a reference comparison, so any distinct SecurityRight
        /// instance throws, whatever its contents.
        /// </summary>
        protected void AssertRight( SecurityRight otherRight )
        {
            if ( (Object) Right != otherRight )
            {
                throw new System.InvalidOperationException( String.Format( "Right {0} is invalid. Expecting right {1}.", otherRight, Right ) );
            }
        }

        private SecurityRight m_right;
        protected Seer.BaseLibCS.Logger m_logger;
    }
}
