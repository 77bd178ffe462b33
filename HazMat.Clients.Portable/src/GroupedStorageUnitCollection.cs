/*
 * Wraps a keyed MvvmHelpers Grouping of items and adds view state to it: a moving flag, a
 * selection string and an icon file name. Each setter raises PropertyChanged only when the new
 * value differs from the stored one, so bound views refresh without redundant notifications.
 */
using System.Collections.Generic;
using System.ComponentModel;

using MvvmHelpers;

namespace HazMat.Clients.Portable {
    public class GroupedStorageUnitCollection<T, TV> : Grouping<T, TV>, INotifyPropertyChanged {
        bool isMovingGroup;
        public bool changeChildren = true;
        public bool updateCount = true;
        string groupSelected = "";
        string stateIcon = "expandedicon.png";

        public GroupedStorageUnitCollection(T key, IEnumerable<TV> items) :
            base(key, items) {
        }


        public event PropertyChangedEventHandler PropertyChanged;
        /// <summary>
        /// The null-conditional invoke skips raising when no handler is subscribed.
        /// </summary>
        protected virtual void OnPropertyChanged(string propertyName) {
            PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(propertyName));
        }

        public bool IsMovingGroup {
            get {
                return isMovingGroup;
            }

            set {
                if (isMovingGroup != value) {
                    isMovingGroup = value;

                    OnPropertyChanged("IsMovingGroup");
                }            
            }
        }

        public string GroupSelected {
            get {
                return groupSelected;
            }
            set {
                // String inequality compares by value, so assigning an equal string raises
                // nothing, while null differs from the initial empty string and does notify.
                if (groupSelected != value) {
                    groupSelected = value;
                    OnPropertyChanged("GroupSelected"); 
                }
            }
        }

        public string StateIcon {
            get {
                return stateIcon;
            }
            set {
                if (stateIcon != value) {
                    stateIcon = value;
                    OnPropertyChanged("StateIcon");
                }
            }
        }


    }
}
