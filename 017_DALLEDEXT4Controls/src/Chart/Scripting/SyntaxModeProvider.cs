/*
 * Supplies syntax highlighting modes for the ICSharpCode text editor from resources embedded in
 * the executing assembly. The constructor reads the mode list once from an embedded
 * SyntaxModes.xml, and each mode's definition is later opened under the same resource namespace.
 */
using System.Collections.Generic;
using System.IO;
using System.Reflection;
using System.Xml;
using ICSharpCode.TextEditor.Document;

namespace DALLEDEX.T4Controls.Chart.Scripting
{
    public class SyntaxModeProvider : ISyntaxModeFileProvider
    {

        public ICollection<SyntaxMode> SyntaxModes
        {
            get
            {
                return syntaxModes;
            }
        }
        private List<SyntaxMode> syntaxModes = null;

        public SyntaxModeProvider()
        {
            Assembly asm = Assembly.GetExecutingAssembly();
            Stream stream = asm.GetManifestResourceStream("T4.T4Controls.Chart.Scripting.SyntaxModes.xml");

            // A missing list resource yields an empty mode list instead of an exception.
            if (stream != null)
            {
                syntaxModes = SyntaxMode.GetSyntaxModes(stream);
            }
            else
            {
                syntaxModes = new List<SyntaxMode>();
            }
        }

        public XmlTextReader GetSyntaxModeFile(SyntaxMode syntaxMode)
        {
            Assembly asm = Assembly.GetExecutingAssembly();
            // For example, a mode whose FileName is "Script.xshd" is read from resource
            // "T4.T4Controls.Chart.Scripting.Script.xshd".
            Stream stream = asm.GetManifestResourceStream("T4.T4Controls.Chart.Scripting." + syntaxMode.FileName);
            return new XmlTextReader(stream);
        }

        /// <summary>
        /// Empty: the list is built only in the constructor and never refreshed.
        /// </summary>
        public void UpdateSyntaxModeList()
        {
        }
    }
}
