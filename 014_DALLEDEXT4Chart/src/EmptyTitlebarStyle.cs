/*
 * Gives a titlebar style with settable colors that start as a gray background, black text and a
 * gray border, exposed for configuration under the name and category "Display Style".
 */
using System;
using System.Drawing;
using DALLEDEX.T4Grid.Configuration;

namespace DALLEDEX.T4Chart {
    internal class EmptyTitlebarStyle : ITitlebarStyle, IConfigurable {
        /// <summary>
        /// IsEmpty reports false even for this default style.
        /// </summary>
        public bool IsEmpty {
            get { return false; }
        }

        public Color BackColor {
            get;
            set;
        } = Color.Gray;

        public Color FontColor {
            get;
            set;
        } = Color.Black;

        public Color BorderColor {
            get;
            set;
        } = Color.Gray;

        public string ObjectName {
            get { return "Display Style"; }
        }

        public string Category {
            get { return "Display Style"; }
        }

        /// <summary>
        /// A new GUID string is made per instance and stays fixed for that instance's lifetime.
        /// </summary>
        public string ObjectId { get; } = Guid.NewGuid().ToString();

        public bool FilterProperty(string propertyname) {
            return false;
        }

        public bool IsEnabled(string propertyname) {
            return true;
        }
    }
}
