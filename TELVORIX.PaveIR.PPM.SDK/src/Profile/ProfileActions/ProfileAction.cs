/*
 * Base for chainable profile operations. Each action changes a ProfileInfo passed by reference and
 * then passes that same value on to its child, so the chain runs from head to tail.
 */
using TELVORIX.PaveIR.PPM.SDK;

namespace TELVORIX.PaveIR.PPM.SDK.Profile.ProfileActions
{
    public abstract class ProfileAction
    {
        #region Member variables

        private ProfileAction _ChildAction;

        #endregion

        public ProfileAction ChildAction
        {
            get { return _ChildAction; }
            set { _ChildAction = value; }
        }

        /// <summary>
        /// The parent runs before its child, so each action sees the changes made by every action
        /// ahead of it.
        /// </summary>
        internal void RecursivePerform(ref ProfileInfo profileInfo)
        {
            Perform(ref profileInfo);
            if (_ChildAction != null)
            {
                _ChildAction.RecursivePerform(ref profileInfo);
            }
        }

        protected abstract void Perform(ref ProfileInfo profileInfo);
    }
}
