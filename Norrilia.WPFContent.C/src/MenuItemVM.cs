/*
 * Holds the data for one menu entry: its icon, text, command and parameter, with child entries
 * nested in the same type to form a tree.
 */
using GalaSoft.MvvmLight.CommandWpf;
using System.ComponentModel;
using System.Windows;
using System.Windows.Input;
using System.Windows.Media.Imaging;
using System.Collections.ObjectModel;
using LORDATIX;

public class MenuItemVM : ObservableObject
    {
        #region Public properties
        public BitmapImage Icon { set; get; }
        public string DisplayName { set; get; }
        public ICommand MenuCommand { set; get; }
        /// <summary>
        /// The setter is private and the constructor fills this collection, so it is never null;
        /// callers add child items rather than replace the list.
        /// </summary>
        public Collection<MenuItemVM> SubMenuCommands { private set; get; }
        #endregion Public properties

        #region Private Declarations
        private object mCommandParameter;
        #endregion

        #region Public Properties
        public object Parameter
        {
            set
            {
                // Unlike the auto-properties above, this goes through the base class's
                // SetProperty, which passes the name "Parameter" for change notification.
                SetProperty(ref mCommandParameter, value, "Parameter");
            }
            get
            {
                return this.mCommandParameter;
            }
        }
        #endregion Public Properties

        public MenuItemVM()
        {
            this.SubMenuCommands = new Collection<MenuItemVM>();
        }
    }
