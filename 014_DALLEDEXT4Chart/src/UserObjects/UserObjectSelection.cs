/*
 * Tracks the selected chart objects and keeps their ObjectState in step: a single selection is
 * Selected, two or more are GroupSelected, and a removed object goes back to None. Each press
 * picks a focus set of selected objects: those with a handle under the cursor, or all selected
 * objects if none has one. A handle drag therefore moves only its owner, while a press elsewhere
 * moves the whole group. Move, release, leave and cancel go to that same focus set until the next
 * press.
 */
using System;
using System.Collections.Generic;

using System.Collections;

using System.Windows.Forms;

using DALLEDEX.T4Chart.Studies;
using DALLEDEX.T4Chart;

namespace DALLEDEX.T4Chart.UserObjects
{
    class UserObjectSelection : IMouseHandler
    {
        ArrayList mSelectedObjects = new ArrayList();
        ArrayList mFocusedObjects = new ArrayList();

        public UserObjectSelection()
        {
        }


        /// <summary>
        /// A removed object is set back to None before the others are restated, because
        /// ResetObjectStates only visits objects still selected.
        /// </summary>
        public void ToggleSelectObject(UserObject obj)
        {
            if (!mSelectedObjects.Contains(obj))
            {
                mSelectedObjects.Add(obj);
            }
            else
            {
                mSelectedObjects.Remove(obj);
                obj.ObjectState = ObjectState.None;
            }

            ResetObjectStates();
        }

        public void SelectObject(UserObject obj)
        {
            Clear();
            AddObject(obj);
        }

        public void AddObject(UserObject obj)
        {
            if (!mSelectedObjects.Contains(obj))
            {
                mSelectedObjects.Add(obj);
            }

            ResetObjectStates();
        }

        public void RemoveObject(UserObject obj)
        {
            if (mSelectedObjects.Contains(obj))
            {
                mSelectedObjects.Remove(obj);
                obj.ObjectState = ObjectState.None;
            }

            ResetObjectStates();
        }

        public bool Contains(UserObject obj)
        {
            return mSelectedObjects.Contains(obj);
        }


        /// <summary>
        /// Every object is reset to None before the list is emptied; otherwise it would keep
        /// showing as selected.
        /// </summary>
        public void Clear()
        {
            foreach (UserObject obj in mSelectedObjects)
            {
                obj.ObjectState = ObjectState.None;
            }

            mSelectedObjects.Clear();
        }

        public int Count
        {
            get { return mSelectedObjects.Count; }
        }

        public UserObject[] SelectedObjects
        {
            get { return (UserObject[])mSelectedObjects.ToArray(typeof(UserObject)); }
        }

        /// <summary>
        /// The count decides every object's state; for example, adding a second object turns both
        /// from Selected into GroupSelected.
        /// </summary>
        private void ResetObjectStates()
        {
            if (mSelectedObjects.Count > 1)
            {
                foreach (UserObject obj in mSelectedObjects)
                {
                    obj.ObjectState = ObjectState.GroupSelected;
                }
            }
            else
            {
                foreach (UserObject obj in mSelectedObjects)
                {
                    obj.ObjectState = ObjectState.Selected;
                }
            }
        }

        public void MouseMove(MouseEventArgs e)
        {
            foreach (UserObject obj in mFocusedObjects)
            {
                obj.MouseMove(e);
            }
        }

        public void MouseDown(MouseEventArgs e)
        {
            mFocusedObjects.Clear();

            foreach (UserObject obj in mSelectedObjects)
            {
                if (obj.OnHandle(e.X, e.Y))
                    mFocusedObjects.Add(obj);
            }

            // No handle was hit, so every selected object receives the press and the whole group
            // moves together.
            if (mFocusedObjects.Count == 0)
            {
                mFocusedObjects.AddRange(mSelectedObjects);
            }

            foreach (UserObject obj in mFocusedObjects)
            {
                obj.MouseDown(e);
            }
        }

        public void MouseUp(MouseEventArgs e)
        {
            foreach (UserObject obj in mFocusedObjects)
            {
                obj.MouseUp(e);
            }
        }

        public void MouseLeave(EventArgs e)
        {
            foreach (UserObject obj in mFocusedObjects)
            {
                obj.MouseLeave(e);
            }
        }

        public void Cancel()
        {
            foreach (UserObject obj in mFocusedObjects)
            {
                obj.Cancel();
            }
        }
    }
}
